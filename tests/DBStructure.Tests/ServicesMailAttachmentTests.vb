''' <summary>
''' The services' queued mails' attachments built as the mail is sent (clsEmailLog.GetEmailAttachment),
''' on the stand-in database.
''' </summary>
Public Class ServicesMailAttachmentTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            ' Each key comes from the value's index, so keys never repeat. A statement that uses
            ' @p0 twice, as the SenderReceiver insert does, needs only one value.
            colParameters.Add("@p" & i, oValues(i))
        Next
        ' The connector's error message is shown only when the statement fails. When there is no
        ' error exception, the ?. operator yields Nothing, so the assertion has no message.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        ' Because the result is the identity, Add calls can be nested. The inner insert runs
        ' first, and its new ID becomes a value of the outer statement.
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>Runs the queue, then builds the attachments of its one line as the sender does; returns each attachment's name and its content's first characters.</summary>
    Friend Shared Function SendAndAttach(typConnection As clsConnectionVars, sFolder As String) As String()
        ' A new log over the same connection turns the requests queued by the test's Email... call
        ' into log lines. This step has to come before reading EmailLogLines.
        Dim objLog As New clsEmailLog(typConnection)
        Assert.True(objLog.CreateOutstandingEmail())
        ' This takes the first row of EmailLogLines without any ordering, so it relies on the
        ' queue holding exactly one line. If the queue is empty, Rows(0) throws.
        Dim typLine As cls_EmailLogLines = clsEmailLogLines.GetEmailLogLines(CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [EmailLogLines]").Rows(0)(0)), typConnection)
        ' The output folder sits under the queue folder and is passed with a trailing separator.
        ' The PDF checks later open files by name from this same out folder.
        Dim sOutput As String = Path.Combine(sFolder, "out") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sOutput)
        ' The attachments are built just as the sender builds them. They are returned as a list,
        ' which is empty when the line carries nothing.
        Dim lstAttachments As List(Of System.Net.Mail.Attachment) = objLog.GetEmailAttachment(sOutput, typLine)
        ' Each entry is the attachment's name, a space, then the first four characters of its
        ' content read as text. A leading U+FEFF byte order mark is stripped first, so a UTF-8 CSV
        ' begins at its header. A PDF gives "%PDF" and a CSV headed Order gives "Orde". Content
        ' shorter than four characters makes Substring throw.
        Dim sAttached() As String = lstAttachments.Select(Function(a) a.Name & " " & New StreamReader(a.ContentStream).ReadToEnd().TrimStart(ChrW(&HFEFF)).Substring(0, 4)).ToArray
        ' Disposing each attachment also disposes its content stream, so nothing stays open when a
        ' test deletes its folder afterwards.
        lstAttachments.ForEach(Sub(a) a.Dispose())
        Return sAttached
    End Function

    ''' <summary>The company whose details head the printouts, and its user signed in, as in the suite's programs.</summary>
    Private Shared Sub SignInUnderCompany(typConnection As clsConnectionVars)
        ' The connection's multilingual processor is handed to its handler before anything is
        ' printed.
        typConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
        ' Saves the company row with its name and postal address; the save must succeed.
        Assert.True(clsCompanyInfo.SaveCompanyInfo(New cls_CompanyInfo With {.Name = "Acme Logistics Pty Ltd", .PostalAddress = New cls_Address With {.Address = "PO Box 7", .Suburb = "Parramatta", .Postcode = "2150"}}, typConnection))
        ' The handler's security object is built over a new User row, with the ID that Add returns
        ' as the signed-in user.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, Add(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
    End Sub

    ''' <summary>A consignment for the debtor from the sender, saved and numbered through the class's own call; returns it.</summary>
    Private Shared Function AddConsignment(typConnection As clsConnectionVars, lDebtorID As Long, lSenderID As Long) As cls_TMS_Consignment
        ' The date, addresses and single line (4 cartons, 120.5 weight) are fixed, so every
        ' consignment built here is alike except for debtor and sender.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .DebtorID = lDebtorID, .SenderID = lSenderID, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders",
            .SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}, .ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"},
            .ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 4, .Weight = 120.5D}}}
        ' InsertConsignment sets the ID and number on the object passed in. Callers then read
        ' typConsignment.ID and Consignment_Number, which is CN000001 for the first consignment in
        ' a fresh database.
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        Return typConsignment
    End Function

    ''' <summary>
    ''' The payment names a TMS_Subcontractor row, and that row names the creditor account whose
    ''' address receives the mail. The expected name SUPP_SP-5.pdf shows
    ''' &lt;&lt;CREDITORCODE&gt;&gt; resolving to SUPP for the account AddAccount makes.
    ''' </summary>
    <Fact>
    Public Sub ASubcontractorsPaymentMailIsSentWithItsRecipientCreatedInvoicePrintedToPdf()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.SubcontractorPayment, EnumEmailLogDetailRunType.SubcontractorPayment)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.SubcontractorPayment, "MAILMERGE_SUBCONTRACTOR_PAYMENT", "Payment <<PAYMENTNO>>", "<<CREDITORCODE>>_<<PAYMENTNO>>")
        Dim lCreditorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.CREDITOR, "driver@supplies.test")
        ' The inner insert creates the subcontractor first, and its ID becomes the payment's
        ' SubcontractorID.
        Dim lPaymentID As Long = Add(typConnection, "INSERT INTO [SubcontractorPaymentHeader] ([PaymentNo], [SubcontractorID]) VALUES ('SP-5', @p0)", Add(typConnection, "INSERT INTO [TMS_Subcontractor] ([CreditorID]) VALUES (@p0)", lCreditorID))
        Assert.True(New clsEmailLog.SubcontractorPayments(typConnection).EmailSubcontractorPayment(lPaymentID, "SP-5"))

        ' Exactly one attachment is expected, and its content must start as a PDF.
        Assert.Equal({"SUPP_SP-5.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        ' The shipped layout puts the document's number alone at the top right of the page.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(Path.Combine(sFolder, "out", "SUPP_SP-5.pdf"))(0), 150, 10, 50, 7))
        ' An empty message history means neither queuing, sending nor printing logged any message.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' The quote goes through the sales quote class's own insert, which numbers it. The same number
    ''' then names the mail and the PDF.
    ''' </summary>
    <Fact>
    Public Sub ASalesQuotesMailIsSentWithTheQuotePrintedToPdf()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.SalesOrder_Quote, EnumEmailLogDetailRunType.SalesOrder_Quote)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.SalesOrderQuote, "MAILMERGE_SALES_QUOTE", "Quote <<QUOTENO>>", "Quote_<<QUOTENO>>")
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "buyer@acme.test")
        ' The sign-in comes after the account is made and before the quote is inserted and
        ' printed.
        SignInUnderCompany(typConnection)
        Dim typQuote As New cls_SalesOrder With {.OrderDate = #7/1/2026#, .CustomerID = lDebtorID, .CustomerReference = "RFQ-12", .WarehouseID = 4, .SalesOrderLines = {}, .SalesOrderExtraCharges = {},
                                                 .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        ' The first quote in a fresh database is numbered SQ0001, and the insert sets typQuote.ID,
        ' which the mail call then uses.
        Assert.Equal("SQ0001", clsSalesOrder_Quote.InsertSalesOrder(typQuote, typConnection))
        Assert.True(New clsEmailLog.SalesOrder_Quote(typConnection).EmailSalesOrder_Quote(typQuote.ID, "SQ0001"))

        Assert.Equal({"Quote_SQ0001.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        ' The shipped layout puts the document's number alone at the top right of the page.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(Path.Combine(sFolder, "out", "Quote_SQ0001.pdf"))(0), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' The invoice row is written directly, with its run and record type. The expected name
    ''' INV_INV-9.pdf takes &lt;&lt;INVOICENO&gt;&gt; from the InvoiceNo column.
    ''' </summary>
    <Fact>
    Public Sub AManualInvoicesMailIsSentWithTheInvoicePrintedToPdfFromItsRunType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Invoice, EnumEmailLogDetailRunType.Invoice)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Invoice, "MAILMERGE_INVOICE", "Invoice <<INVOICENO>>", "INV_<<INVOICENO>>")
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "accounts@acme.test")
        ' The invoice names its run (NumField10), whose type says which printout the mail carries.
        Dim lRunTypeID As Long = clsParamVar.GetClass(typConnection, "INVOICE_RUN_TYPE", ManageParameters.ReturnTypes.Code, "MINV").ID
        ' The record type is looked up through NumField1, the enum's value, and its ID is stored
        ' in Type_InvCred.
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "INVOICE_RECORD_TYPE", eInvoiceRecordType.Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lInvoiceID As Long = Add(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [Type_InvCred], [NumField10], [TotalAmount]) VALUES ('INV-9', @p0, @p1, @p2, 110)", lDebtorID, lInvoiceTypeID, lRunTypeID)
        Assert.True(New clsEmailLog.Invoice(typConnection).EmailInvoice(lInvoiceID, "INV-9"))

        Assert.Equal({"INV_INV-9.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        ' The shipped layout puts the document's number alone at the top right of the page.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(Path.Combine(sFolder, "out", "INV_INV-9.pdf"))(0), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' The statement is mailed for one debtor and one ledger period, with 202603 as the statement
    ''' month.
    ''' </summary>
    <Fact>
    Public Sub ADebtorsStatementMailIsSentWithTheStatementOfItsPeriodPrintedToPdf()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Statement, EnumEmailLogDetailRunType.Statement)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.DebtorStatement, "MAILMERGE_DEBTOR_STATEMENT", "Statement <<STATEMENTMONTH>>", "<<CUSTOMERNO>>_<<STATEMENTMONTH>>")
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "accounts@acme.test")
        SignInUnderCompany(typConnection)
        ' AddOpenMarch returns the ID of an open period, which the mail call passes on beside the
        ' month text.
        Dim lPeriodID As Long = LedgerTests.AddOpenMarch(typConnection)
        Assert.True(New clsEmailLog.DebtorStatement(typConnection).EmailDebtorStatement(lDebtorID, lPeriodID, "202603"))

        ' ACME_202603.pdf shows <<CUSTOMERNO>> resolving to ACME for this debtor account and
        ' <<STATEMENTMONTH>> to the month passed in.
        Assert.Equal({"ACME_202603.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' Two senders each get a default address and a consignment of their own. Only the one picked
    ''' up by manifest 7 is alerted, and only once even though it has two pickup lines.
    ''' </summary>
    <Fact>
    Public Sub AManifestPickupInTransitAlertsEachOfItsPickupConsignmentsSenderOnce()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Consignment_Pickup_InTransit_Alert, EnumEmailLogDetailRunType.Consignment_Pickup_InTransit_Alert)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Consignment_Pickup_InTransit_Alert, "MAILMERGE_CONSIGNMENT_ALERT", "<<CONSIGNMENTNO>> is picked up", "CN_<<CONSIGNMENTNO>>")
        ' The TRANSPORT preference row turns the pickup-in-transit alert on by setting its
        ' DefaultID to the Yes value.
        Add(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@p0, 'CONSIGNMENT_PICKUP_IN_TRANSIT_ALERT', @p1)",
            EmailJobsTests.AddEnumParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "TRANSPORT", 0), clsYesNoVar.Yes(typConnection))
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test")
        Dim lstConsignmentIDs As New List(Of Long)
        For Each sSender In {"dock@sender.test", "yard@other.test"}
            Dim lSenderID As Long = Add(typConnection, "INSERT INTO [SenderReceiver] ([Code], [Name]) VALUES (@p0, @p0)", sSender)
            ' Each sender gets a default address under the SenderReceiver reference type, so its
            ' consignment's alert has somewhere to go.
            Assert.True(typConnection.dbcConnector.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lSenderID, .ReferenceType = ReferenceType.SENDERRECEIVER, .EmailAddress = sSender, .IsDefault = 1}, typConnection)))
            lstConsignmentIDs.Add(AddConsignment(typConnection, lDebtorID, lSenderID).ID)
        Next
        ' The first consignment is picked up by the manifest in two lines; the second is only delivered by it.
        Dim sAddLine As String = "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [ManifestType]) VALUES (7, @p0, @p1)"
        ' The same consignment appears twice as a pickup; a single queued alert shows that
        ' duplicates are collapsed to one sender mail.
        Add(typConnection, sAddLine, lstConsignmentIDs(0), CInt(e_ManifestType.Pickup))
        Add(typConnection, sAddLine, lstConsignmentIDs(0), CInt(e_ManifestType.Pickup))
        ' A delivery line does not count as a pickup, so the second sender gets nothing.
        Add(typConnection, sAddLine, lstConsignmentIDs(1), CInt(e_ManifestType.Delivery))

        ' The alert class is disposable, so Using ends it once manifest 7 has been queued.
        Using objAlert As New clsEmailLog.ConsignmentPickupInTransitAlert(typConnection)
            Assert.True(objAlert.EmailManifestConsignmentPickupsInTransitAlert(7))
        End Using

        EmailJobsTests.AssertQueued(typConnection, sFolder, "CN000001 is picked up", "CN_CN000001", "dock@sender.test")
    End Sub

    ''' <summary>
    ''' The consignment is mailed to its debtor. The expected attachment name takes
    ''' &lt;&lt;CONSIGNMENTNO&gt;&gt; from the number set at insert.
    ''' </summary>
    <Fact>
    Public Sub AConsignmentNotesMailIsSentWithTheConsignmentPrintedToPdf()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Consignment, EnumEmailLogDetailRunType.ConsignmentNote)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Consignment_ForDebtor, "MAILMERGE_CONSIGNMENT", "Consignment <<CONSIGNMENTNO>>", "CN_<<CONSIGNMENTNO>>")
        ' A sender ID of 0 is passed, so no SenderReceiver row is involved.
        Dim typConsignment As cls_TMS_Consignment = AddConsignment(typConnection, EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test"), 0)
        SignInUnderCompany(typConnection)
        Assert.True(New clsEmailLog.Consignment(typConnection).EmailConsignment(typConsignment.ID, clsEmail_Consignment.EnumConsignmentEmailType.ForDebtor, typConsignment.Consignment_Number))

        Assert.Equal({"CN_CN000001.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' Here the attachment is not printed. It is the signed POD file fetched through the handler's
    ''' server interface from the POD image location.
    ''' </summary>
    <Fact>
    Public Sub AProofOfDeliveryMailIsSentWithTheSignedPodFetchedFromTheServer()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Consignment_POD, EnumEmailLogDetailRunType.Consignment_POD)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Consignment_POD, "MAILMERGE_CONSIGNMENT_POD", "Delivered: <<CONSIGNMENTNO>>", "POD_<<CONSIGNMENTNO>>")
        Dim typConsignment As cls_TMS_Consignment = AddConsignment(typConnection, EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test"), 0)
        ' The signed POD was filed on the application server under the POD image location.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('POD_IMAGE_LOCATION', 'DEFAULT', 'Default', 'pods')")
        ' This update has no filter; it reaches the one consignment because it is the only one in
        ' the table.
        Add(typConnection, "UPDATE [TMS_Consignment] SET [PODImageFilename] = 'signed_CN000001.pdf'")
        ' FileServerStandIn replaces the server interface, so the file saved next is the one the
        ' POD mail later fetches.
        typConnection.chlHandler.ServerInterface = New FileServerStandIn
        ' The path joins the location folder and the consignment's POD filename. The content
        ' starts with %PDF so the attachment check can tell it apart.
        typConnection.chlHandler.ServerInterface.SaveFile(New SystemPublicInterface.cls_FileStructure With {.Filename = "pods\signed_CN000001.pdf", .FileContent = System.Text.Encoding.ASCII.GetBytes("%PDF-1.4 signed")})
        Assert.True(New clsEmailLog.ConsignmentPOD(typConnection).EmailConsignmentPOD(typConsignment.ID, typConsignment.Consignment_Number))

        ' The attachment is renamed from the template while its content is the saved file's.
        Assert.Equal({"POD_CN000001.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        ' The POD detail loaded the PDF icon (none here) into clsPOD's shared field: cleared for later tests.
        GetType(clsPOD).GetField("_imgPDFIcon", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub APalletLoadsMailIsSentWithTheLoadPrintedToPdf()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.PalletLoad, EnumEmailLogDetailRunType.PalletLoad)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.PalletLoad, "MAILMERGE_PALLET_LOAD", "Pallet load <<LOADNO>>", "Load_<<LOADNO>>")
        ' PALLET_LOAD_EMAIL is an active row whose Description holds an address.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Active]) VALUES ('PALLET_LOAD_EMAIL', 'DESPATCH', 'despatch@example.test', 1)")
        SignInUnderCompany(typConnection)
        Dim lLoadID As Long = Add(typConnection, "INSERT INTO [WMS_PalletLoad] ([LoadNo], [EnteredDate]) VALUES ('PL-3', '2026-03-12')")
        ' The call takes a list of load IDs; a single load yields one queued line.
        Assert.True(New clsEmailLog.PalletLoad(typConnection).EmailPalletLoad(New List(Of Long) From {lLoadID}))

        Assert.Equal({"Load_PL-3.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' The report goes out in the output type named by its schedule's config. CSV gives Open
    ''' orders.csv, and the file's first line is the field alias header.
    ''' </summary>
    <Fact>
    Public Sub ADataWizardReportsMailIsSentWithTheReportExportedInItsSchedulesOutputType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.DataWizard_Report, EnumEmailLogDetailRunType.DataWizardReport)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.DataWizardReport, "MAILMERGE_DATAWIZARD_REPORT", "<<DWZ_NAME>>", "<<DWZ_NAME>>")
        ' The CSV attach file type must exist so that the output type value "CSV" can be matched.
        EmailJobsTests.AddEnumParam(typConnection, "EMAIL_ATTACH_FILE_TYPE", "CSV", eEmailAttachFileType.CSV)
        ' The recipient and output type config rows are created so that their IDs can be stored as
        ' TaskConfigID on the schedule.
        Dim lRecipientsID As Long = EmailJobsTests.AddEnumParam(typConnection, "TASKSCHEDULECONFIG", "DATAWIZARDREPORT_EMAIL_RECIPIENTS", 0)
        Dim lOutputID As Long = EmailJobsTests.AddEnumParam(typConnection, "TASKSCHEDULECONFIG", "DATAWIZARDREPORT_OUTPUT_TYPE", 0)
        ' At least one SalesOrder row exists, so the export holds a data row under its header.
        Add(typConnection, "INSERT INTO [SalesOrder] ([OrderNo]) VALUES ('SO0001')")
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Sales", .Description = "Sales orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "_ivSales", .ViewAlias = "S", .ViewOrder = 1, .JoinType = cls_DWZ_Builder_View.eJoinType.None})
        ' The field's alias, Order, becomes the CSV header, and that header is why the content
        ' check reads "Orde".
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "OrderNo", .FieldAlias = "Order", .FieldOrder = 1})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        Assert.True(clsDWZ_Report.InsertDWZReport(New cls_DWZ_Report(typConnection) With {.Name = "Open orders", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}, typConnection))
        ' The report is read back by name to get its saved ID and its task schedule before the
        ' schedule is filled in.
        Dim typReport As cls_DWZ_Report = clsDWZ_Report.GetDWZReport("WHERE [Name] = 'Open orders'", typConnection)
        With typReport._TaskSchedule
            .TaskType = eTaskType.DataWizardReport
            .ScheduleName = "Open orders"
            .Enabled = DBConnector.YesNoType.Yes
            .TaskFrequency.ScheduleType = eTaskScheduleType.RunManuallyOnRequest
            .TaskScheduleConfig.Add(New cls_TaskScheduleConfig With {.TaskConfigID = lRecipientsID, .ConfigValue = "sales@example.test"})
            ' The output type is given as text, matched against the CSV file type added above.
            .TaskScheduleConfig.Add(New cls_TaskScheduleConfig With {.TaskConfigID = lOutputID, .ConfigValue = "CSV"})
        End With
        Assert.True(clsDWZ_Report.UpdateDWZReport(typReport, typConnection))
        ' The report is loaded again by ID, so the mail call sees the updated schedule and its
        ' config.
        Assert.True(New clsEmailLog.DataWizard(typConnection).EmailDataWizardDocument(clsDWZ_Report.GetDWZReport(typReport.ID, typConnection), EnumEmailLogRunType.DataWizard_Report))

        Assert.Equal({"Open orders.csv Orde"}, SendAndAttach(typConnection, sFolder))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub TheCustomerOrderImportExceptionsMailIsSentWithTheOutstandingExceptionsExported()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.CustomerOrderImportExceptions, EnumEmailLogDetailRunType.CustomerOrderImportExceptions)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.CustomerOrderImportExceptions, "MAILMERGE_CO_IMPORT_EXCEPTIONS", "Order import exceptions", "Exceptions")
        ' The schedule's recipients config supplies the address for the exceptions mail. Saving it
        ' sets typSchedule.ID, which the mail call takes.
        Dim typSchedule As New cls_TaskSchedule(typConnection) With {.ScheduleName = "Import exceptions", .Description = "Nightly import exceptions"}
        typSchedule.TaskFrequency.ScheduleType = eTaskScheduleType.RunManuallyOnRequest
        typSchedule.TaskScheduleConfig.Add(New cls_TaskScheduleConfig With {.TaskConfigID = EmailJobsTests.AddEnumParam(typConnection, "TASKSCHEDULECONFIG", "CO_IMPEXCEP_RECIPIENTS", 0), .ConfigValue = "orders@example.test"})
        Assert.True(clsTaskSchedule.SaveTaskSchedule(typSchedule, typConnection, False))
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [CustomerReference]) VALUES ('CO-7', 'PO 55')")
        ' One exception is outstanding and one is cleared. The expected two CSV rows (header plus
        ' one) show that cleared exceptions are left out.
        Add(typConnection, "INSERT INTO [CustomerOrderImportExceptions] ([CustomerOrderID], [ErrorMessage], [FileName], [IsExceptionCleared], [LogWhen]) VALUES (@p0, 'Unknown product X1', 'orders.csv', 0, '2026-03-02'), (@p0, 'Cleared earlier', 'orders.csv', 1, '2026-03-01')", lOrderID)
        Assert.True(New clsEmailLog.SendCOImportExceptions(typConnection).EmailCOImportExceptions(typSchedule.ID, "Nightly import exceptions"))

        Dim objLog As New clsEmailLog(typConnection)
        Assert.True(objLog.CreateOutstandingEmail())
        Dim typLine As cls_EmailLogLines = clsEmailLogLines.GetEmailLogLines(CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [EmailLogLines]").Rows(0)(0)), typConnection)
        ' This attachment is built straight into the queue folder, and Single asserts there is
        ' exactly one.
        Dim objAttachment As System.Net.Mail.Attachment = objLog.GetEmailAttachment(sFolder, typLine).Single
        Assert.Equal("Exceptions.csv", objAttachment.Name)
        ' Splitting on both CR and LF with empty entries removed gives one element per row,
        ' whatever the line ending.
        Dim sRows() As String = New StreamReader(objAttachment.ContentStream).ReadToEnd().TrimStart(ChrW(&HFEFF)).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        objAttachment.Dispose()
        Assert.Equal(2, sRows.Length)
        ' The row begins with order number, customer reference, an empty column, the message and
        ' the file name; the columns after that are not checked.
        Assert.StartsWith("CO-7,PO 55,,Unknown product X1,orders.csv,", sRows(1))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' The pro forma is printed from a sales quote. Its file name takes &lt;&lt;DOCUMENTNO&gt;&gt;,
    ''' which resolves to SQ0001-00, not to the plain quote number.
    ''' </summary>
    <Fact>
    Public Sub ASalesQuotesProFormaInvoiceMailIsSentWithTheProFormaPrintedToPdf()
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.ProFormaInvoice_SalesQuote, EnumEmailLogDetailRunType.ProFormaInvoice_SalesQuote)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.ProFormaInvoice_SalesQuote, "MAILMERGE_SALES_QUOTE", "Pro forma invoice <<ORDERNO>>", "PF_<<DOCUMENTNO>>")
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "accounts@acme.test")
        SignInUnderCompany(typConnection)
        Dim typQuote As New cls_SalesOrder With {.OrderDate = #7/1/2026#, .CustomerID = lDebtorID, .WarehouseID = 4, .SalesOrderLines = {}, .SalesOrderExtraCharges = {},
                                                 .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        Assert.Equal("SQ0001", clsSalesOrder_Quote.InsertSalesOrder(typQuote, typConnection))
        Assert.True(New clsEmailLog.ProFormaInvoice_SalesQuote(typConnection).EmailProFormaInvoice_SalesQuote(typQuote.ID, "SQ0001"))

        ' The -00 suffix on the quote number is what the pro forma's document number adds.
        Assert.Equal({"PF_SQ0001-00.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        ' The shipped layout puts the document's number alone at the top right of the page.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(Path.Combine(sFolder, "out", "PF_SQ0001-00.pdf"))(0), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' The consignment is mailed to the web user who booked it, not to its debtor; the attachment
    ''' carries the same name as on the debtor path.
    ''' </summary>
    <Fact>
    Public Sub AWebUsersConsignmentMailIsSentWithTheWebConsignmentPrintedToPdf()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Consignment, EnumEmailLogDetailRunType.ConsignmentNote)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Consignment_ForWebUser, "MAILMERGE_CONSIGNMENT", "Consignment <<CONSIGNMENTNO>>", "CN_<<CONSIGNMENTNO>>")
        Dim lWebUserID As Long = Add(typConnection, "INSERT INTO [WebUser] ([UserName], [DisplayName], [Active]) VALUES ('Jo', 'Jo', 1)")
        ' The web user's default address is saved under the WEBUSER reference type, so the mail
        ' can find it through the consignment's WebUserID.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lWebUserID, .ReferenceType = ReferenceType.WEBUSER, .EmailAddress = "jo@example.test", .IsDefault = 1}, typConnection)))
        Dim typConsignment As cls_TMS_Consignment = AddConsignment(typConnection, EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test"), 0)
        ' This update has no filter; it links the web user to the one consignment in the table.
        Add(typConnection, "UPDATE [TMS_Consignment] SET [WebUserID] = @p0", lWebUserID)
        SignInUnderCompany(typConnection)
        Assert.True(New clsEmailLog.Consignment(typConnection).EmailConsignment(typConsignment.ID, clsEmail_Consignment.EnumConsignmentEmailType.ForWebUser, typConsignment.Consignment_Number))

        Assert.Equal({"CN_CN000001.pdf %PDF"}, SendAndAttach(typConnection, sFolder))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' Saving a note's status and follow-up lists replaces its stored rows, while rows of other
    ''' notes stay as they were.
    ''' </summary>
    <Fact>
    Public Sub ASupportNotesStatusAndFollowUpHistoriesAreReplacedByItsLists()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Note 5 starts with one old status and note 6 with one. Note 6's row must still be there
        ' after note 5 is saved.
        Add(typConnection, "INSERT INTO [SupportStatusHistory] ([SupportNoteID], [StatusID]) VALUES (5, 1), (6, 1)")
        Add(typConnection, "INSERT INTO [SupportFollowUpHistory] ([SupportNoteID], [FollowUpDescription]) VALUES (5, 'Old call')")
        Dim typNote As New cls_Support_Notes With {.ID = 5,
            .SupportStatusHistory = {New cls_SupportStatusHistory With {.StatusID = 2, .StatusChangedDate = #3/2/2026 9:00#}, New cls_SupportStatusHistory With {.StatusID = 3, .StatusChangedDate = #3/3/2026 9:00#}},
            .SupportFollowUpHistory = {New cls_SupportFollowUpHistory With {.FollowUpDate = #3/4/2026#, .FollowUpDescription = "Call back"}}}

        ' The note object holds only its ID and the new lists, and each save works from those
        ' alone.
        Assert.True(clsSupportStatusHistory.SaveSupportStatusHistorys(typNote, typConnection))
        Assert.True(clsSupportFollowUpHistory.SaveSupportFollowUpHistorys(typNote, typConnection))

        ' The status IDs are sorted before comparing, so the check does not depend on the order in
        ' which rows are returned.
        Assert.Equal({2L, 3L}, clsSupportStatusHistory.GetSupportStatusHistory(5, typConnection).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("StatusID"))).OrderBy(Function(l) l).ToArray)
        Assert.Equal("Call back", clsSupportFollowUpHistory.GetSupportFollowUpHistory(5, typConnection).Tables(0).Rows.Cast(Of DataRow).Single()("FollowUpDescription").ToString)
        ' Note 6 still has exactly its one row, so the save touched only note 5.
        Assert.Equal(1, clsSupportStatusHistory.GetSupportStatusHistory(6, typConnection).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The template's fields for a generic mailing type are the columns of the stored statement
    ''' that the type's Value names.
    ''' </summary>
    <Fact>
    Public Sub AGenericMailingTypesTemplateOffersTheColumnsOfItsStoredStatement()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('CUSTOMER_ORDER_FIELDS', 'SELECT [OrderNo], [CustomerReference] FROM [CustomerOrder]', 'Customer order fields')")
        ' Although a CustomerOrder row exists, the view is expected to hold no rows: only the
        ' statement's columns are offered.
        Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo]) VALUES ('CO-7')")
        ' The mailing type is found by its enum (NumField1); its Value names the statement.
        Add(typConnection, "UPDATE [Param] SET [Value] = 'CUSTOMER_ORDER_FIELDS' WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @p0", CInt(EnumEmailAndExportType.CustomerOrder))

        ' The mailing type is passed as its enum and found through NumField1, then its Value leads
        ' to CUSTOMER_ORDER_FIELDS.
        Dim dvwFields As DataView = clsEmailDocumentTemplate.GetFields_Generic(EnumEmailAndExportType.CustomerOrder, typConnection)

        ' The columns come back in the statement's own select order.
        Assert.Equal({"OrderNo", "CustomerReference"}, dvwFields.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        Assert.Equal(0, dvwFields.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
