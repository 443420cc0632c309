''' <summary>
''' The mail-merge statements that the e-mail builders merge their documents with: a template's MERGEFIELDs
''' are filled from the statement that the e-mail type's EXPORT_MAILING_TYPE row names, for the builder's document.
''' </summary>
Public Class MailMergeTests

    ''' <summary>The EMAIL_TEMPLATE folder, where the templates' RTF files are kept.</summary>
    Private Shared Function PrepareFolder(typConnection As clsConnectionVars) As String
        ' A GUID in the folder name gives each test its own folder, so template files from
        ' different tests or runs never mix. Each test removes the folder recursively at its end.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "MailMergeTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        ' Finds the DIRECTORY_TYPE parameter whose Code is EMAIL_TEMPLATE. Saving a directory
        ' config for it points template lookups at the new folder.
        Dim lDirectoryTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lDirectoryTypeID, .DirectoryPath = sFolder}, typConnection))
        Return sFolder
    End Function

    ''' <summary>
    ''' Sets the e-mail type (looked up by its number, NumField1, naming sStatement) and an active template whose RTF holds one
    ''' MERGEFIELD each of sFields, then merges it for the document as the builders do.
    ''' </summary>
    Private Shared Function Merge(typConnection As clsConnectionVars, sFolder As String, eType As EnumEmailAndExportType, sStatement As String, lReferenceID As Long, ParamArray sFields As String()) As String
        ' MailingType sets up the e-mail type row that names sStatement. Its ID becomes the
        ' template's TemplateForID, which links the template to that type.
        Dim lMailTypeID As Long = EmailJobsTests.MailingType(typConnection, eType, sStatement)
        ' The parameter lists are read once and kept; a list changed since is read again, as after editing it.
        clsParamVar.Reset(typConnection, "EXPORT_MAILING_TYPE")
        ' Active = 1 makes this the type's template in use. Each Merge call inserts a new
        ' template, so one test can merge several types, each with its own file.
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = eType.ToString, .TemplateForID = lMailTypeID, .Sender = "office@example.test",
                                                               .Subject = eType.ToString, .Active = 1, .Filename = "", .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        ' Builds one RTF MERGEFIELD per name, joined by " / ", with x as every field's result
        ' text. For example, fields TxnNo and NoteDescription are expected to give "SN0042 /
        ' Printer offline". The expected strings therefore show the merged values in field order,
        ' and a leftover x means a field was not filled. The file is named by the template's ID
        ' plus .RTF.
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".RTF"), "{\rtf1\ansi " & String.Join(" / ", sFields.Select(Function(s) "{\field{\*\fldinst MERGEFIELD " & s & "}{\fldrslt x}}")) & "}")

        ' Passes the e-mail type and the document's ID just as the builders do. Trim drops leading
        ' and trailing whitespace from the merged text form, so only the joined values are
        ' compared.
        Return clsEmailTemplate.GetEmailTemplate(eType, lReferenceID, typConnection, False, 0)._TemplateContent_TXT.ToString.Trim
    End Function

    Private Shared Function AddDebtor(typConnection As clsConnectionVars) As Long
        ' The one debtor the tests use, DebtorNo ACME. Its DebtorNo and DebtorName appear as
        ' DebtorCode, DebtorNo, DebtorName or CustomerName, depending on the statement.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('ACME', 'Acme Pty Ltd')"))
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub SupportNoteMailMergesTheNoteItsCustomerAndItsAllocatedUser()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        Dim lDebtorID As Long = AddDebtor(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        ' Identity here is the User row just inserted. It has to be read before the note insert
        ' replaces it.
        Dim colNote As New Hashtable From {{"@Debtor", lDebtorID}, {"@User", typConnection.dbcConnector.Identity}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Support_Notes] ([TxnNo], [DebtorID], [AllocatedToID], [NoteDescription]) VALUES ('SN0042', @Debtor, @User, 'Printer offline')", colNote))

        ' Identity is now the Support_Notes row's ID, which becomes the document the merge is
        ' filtered on.
        Dim sText As String = Merge(typConnection, sFolder, EnumEmailAndExportType.SupportNote_Overdue, "MAILMERGE_SUPPORT_NOTES", typConnection.dbcConnector.Identity, "TxnNo", "NoteDescription", "DebtorName", "AllocatedTo")

        ' AllocatedTo is expected to be the user's Name, reached through AllocatedToID, and
        ' DebtorName comes through DebtorID.
        Assert.Equal("SN0042 / Printer offline / Acme Pty Ltd / Anna Lee", sText)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub DataWizardReportAndFormMailMergeTheirNames()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [DWZ_Report] ([Name], [Description], [ExportFileName]) VALUES ('Sales', 'Sales by month', 'sales.pdf')"))
        ' Each ID is captured right after its own insert, because the next insert changes
        ' Identity.
        Dim lReportID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [DWZ_Form] ([Code], [Name], [Description]) VALUES ('INV', 'Invoice form', 'Invoices')"))
        Dim lFormID As Long = typConnection.dbcConnector.Identity

        ' Report and form use different statements and e-mail types, and each call adds its own
        ' template and file in the same folder.
        Assert.Equal("Sales by month / sales.pdf", Merge(typConnection, sFolder, EnumEmailAndExportType.DataWizardReport, "MAILMERGE_DATAWIZARD_REPORT", lReportID, "Description", "ExportFileName"))
        Assert.Equal("INV / Invoice form", Merge(typConnection, sFolder, EnumEmailAndExportType.DataWizardForm, "MAILMERGE_DATAWIZARD_FORM", lFormID, "Code", "Name"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub CustomerOrderImportExceptionsMailMergeTheirTaskSchedule()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TaskSchedule] ([ScheduleName], [Description]) VALUES ('CO import', 'Nightly order import')"))

        ' Identity is the TaskSchedule row, so the schedule itself is the document being merged.
        Dim sText As String = Merge(typConnection, sFolder, EnumEmailAndExportType.CustomerOrderImportExceptions, "MAILMERGE_CO_IMPORT_EXCEPTIONS", typConnection.dbcConnector.Identity, "ScheduleName", "Description")

        Assert.Equal("CO import / Nightly order import", sText)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub InvoiceAndItsConsignmentSummaryMailMergeTheCustomerAndTheCompany()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        Dim lDebtorID As Long = AddDebtor(typConnection)
        ' The company name as the mail merges name it.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('DOCUMENT_COMPANY_INFO_FIELD_MATCH', 'CompanyName', 'Acme Logistics')"))
        ' CompanyName in the merge is expected to come from the Param row above, not from the
        ' invoice or the debtor. TotalAmount is stored but never merged.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [TotalAmount]) VALUES ('INV-9', @Debtor, 110)", New Hashtable From {{"@Debtor", lDebtorID}}))

        ' Read here because the consignment inserts below would change Identity.
        Dim lInvoiceID As Long = typConnection.dbcConnector.Identity

        Dim sText As String = Merge(typConnection, sFolder, EnumEmailAndExportType.Invoice, "MAILMERGE_INVOICE", lInvoiceID, "InvoiceNo", "DebtorName", "CompanyName")

        Assert.Equal("INV-9 / Acme Pty Ltd / Acme Logistics", sText)
        ' The summary of the consignments an invoice charges takes the invoice's path.
        For Each sNumber In {"CN1", "CN2"}
            ' Both consignments point at the invoice through InvoiceID, which is what
            ' ConsignmentCount is expected to count: 2.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [DebtorID], [InvoiceID]) VALUES (@Number, @Debtor, @Invoice)",
                                                           New Hashtable From {{"@Number", sNumber}, {"@Debtor", lDebtorID}, {"@Invoice", lInvoiceID}}))
        Next
        ' The summary statement is filtered on the invoice's ID, as the invoice statement is, and
        ' it adds the count of consignments linked to it.
        Assert.Equal("INV-9 / 2 / Acme Pty Ltd / Acme Logistics", Merge(typConnection, sFolder, EnumEmailAndExportType.ConsignInvoiceCustSummary, "MAILMERGE_CONSIGNMENT_INVOICE_SUMMARY", lInvoiceID, "InvoiceNo", "ConsignmentCount", "DebtorName", "CompanyName"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub StatementMailMergesTheCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        Dim lDebtorID As Long = AddDebtor(typConnection)

        ' A statement's document is the debtor itself, so the debtor's ID is the reference.
        Dim sText As String = Merge(typConnection, sFolder, EnumEmailAndExportType.DebtorStatement, "MAILMERGE_DEBTOR_STATEMENT", lDebtorID, "DebtorNo", "DebtorName")

        Assert.Equal("ACME / Acme Pty Ltd", sText)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub StatementMailMergesAnAuthorNameWithAnApostrophe()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        Dim lDebtorID As Long = AddDebtor(typConnection)
        ' The name goes in as a parameter so its apostrophe is stored as written. The merge must
        ' then carry it through without it breaking the statement's text.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('MARY', @Name)", New Hashtable From {{"@Name", "Mary O'Reilly"}}))
        typConnection.chlHandler.UserID = typConnection.dbcConnector.Identity
        ' UserID and a SecurityObject rebuilt for that user make it the current user. AuthorName
        ' is expected to be that user's Name.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typConnection.chlHandler.UserID)

        Dim sText As String = Merge(typConnection, sFolder, EnumEmailAndExportType.DebtorStatement, "MAILMERGE_DEBTOR_STATEMENT", lDebtorID, "DebtorName", "AuthorName")

        Assert.Equal("Acme Pty Ltd / Mary O'Reilly", sText)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub PurchaseOrderMailMergesTheOrderAndWhoEnteredIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('BOB', 'Bob Stone')"))
        ' Identity is still the User row here, so @User links the order to it through EnteredByID.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo], [SupplierName], [EnteredByID]) VALUES ('PO-5', 'Bolts Ltd', @User)", New Hashtable From {{"@User", typConnection.dbcConnector.Identity}}))

        ' Identity is now the PurchaseOrder row. EnteredBy is expected to be the Name of the user
        ' linked through EnteredByID.
        Dim sText As String = Merge(typConnection, sFolder, EnumEmailAndExportType.PurchaseOrder, "MAILMERGE_PURCHASE_ORDER", typConnection.dbcConnector.Identity, "OrderNo", "SupplierName", "EnteredBy")

        Assert.Equal("PO-5 / Bolts Ltd / Bob Stone", sText)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub ConsignmentMailMergesTheConsignmentAndItsCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        Dim lDebtorID As Long = AddDebtor(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [DebtorID], [ReceiverName]) VALUES ('CN100', @Debtor, 'Widget Shop')", New Hashtable From {{"@Debtor", lDebtorID}}))

        ' Identity is the consignment. DebtorName comes through DebtorID and ReceiverName straight
        ' from the consignment row.
        Dim sText As String = Merge(typConnection, sFolder, EnumEmailAndExportType.Consignment_ForDebtor, "MAILMERGE_CONSIGNMENT", typConnection.dbcConnector.Identity, "Consignment_Number", "ReceiverName", "DebtorName")

        Assert.Equal("CN100 / Widget Shop / Acme Pty Ltd", sText)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub RejectedCustomerOrderMailMergesItsLineCustomerAndProduct()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        Dim lDebtorID As Long = AddDebtor(typConnection)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('BOLT10', 'Bolt 10 mm')"))
        Dim colLine As New Hashtable From {{"@Debtor", lDebtorID}, {"@Product", typConnection.dbcConnector.Identity}}
        ' The log line's general-purpose columns carry the rejected order. Going by the expected
        ' output, TextField1 gives OrderReference, TextField2 gives CustomerReference and
        ' NumField1 leads to the product's Code. RefID and NumField2 both hold the debtor, so the
        ' test cannot tell which one DebtorName is read from. TextField3 is not merged.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [EmailLogLines] ([RefID], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES (@Debtor, @Product, @Debtor, 'SO-77', 'PO 1234', 'orders.csv')", colLine))

        ' Identity is the EmailLogLines row, which is the document of a rejected order.
        Dim sText As String = Merge(typConnection, sFolder, EnumEmailAndExportType.RejectedCustomerOrder, "MAILMERGE_REJECTED_CUSTOMER_ORDER", typConnection.dbcConnector.Identity, "OrderReference", "CustomerReference", "DebtorName", "ProductCode")

        Assert.Equal("SO-77 / PO 1234 / Acme Pty Ltd / BOLT10", sText)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>Runs sSQL with the values given as @p0, @p1, ... and returns the new row's ID.</summary>
    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray values As Object()) As Long
        ' Values are named @p0, @p1 and so on in the order given. With no values the table is
        ' empty and the SQL runs unchanged.
        Dim hshParameters As New Hashtable
        For i As Integer = 0 To values.Length - 1
            hshParameters.Add("@p" & i, values(i))
        Next
        ' Passing sSQL as the assertion message shows which statement failed.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, hshParameters), sSQL)
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub DocumentsFilteredOnTheirOwnIDMailMergeTheirFields()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        Dim lDebtorID As Long = AddDebtor(typConnection)
        Dim lCreditorID As Long = Add(typConnection, "INSERT INTO [Creditor] ([Code], [Name]) VALUES ('BOLTS', 'Bolts Ltd')")
        Dim lReceiverID As Long = Add(typConnection, "INSERT INTO [SenderReceiver] ([Code], [Name]) VALUES ('SHOP', 'Widget Shop')")

        ' Finance: a remittance advice, a creditor invoice and a subcontractor payment.
        Dim lPaymentID As Long = Add(typConnection, "INSERT INTO [FMS_CreditorPaymentsHeader] ([PaymentNo], [CreditorID], [TotalAmount]) VALUES ('PAY-3', @p0, 250)", lCreditorID)
        ' CreditorName is expected to come through CreditorID from the Creditor row's Name.
        Assert.Equal("PAY-3 / Bolts Ltd", Merge(typConnection, sFolder, EnumEmailAndExportType.Remittance, "MAILMERGE_REMITTANCE", lPaymentID, "PaymentNo", "CreditorName"))
        Dim lInvoiceID As Long = Add(typConnection, "INSERT INTO [FMS_CreditorInvoice] ([InvoiceNo], [InvoiceRef], [CreditorID]) VALUES ('CI-8', 'B-1001', @p0)", lCreditorID)
        ' The merge shows InvoiceRef (B-1001), not InvoiceNo (CI-8), and CreditorCode is the
        ' Creditor row's Code.
        Assert.Equal("B-1001 / BOLTS", Merge(typConnection, sFolder, EnumEmailAndExportType.CreditorInvoice, "MAILMERGE_CREDITOR_INVOICE", lInvoiceID, "InvoiceRef", "CreditorCode"))
        Dim lSubcontractorID As Long = Add(typConnection, "INSERT INTO [TMS_Subcontractor] ([CreditorID]) VALUES (@p0)", lCreditorID)
        ' SubcontractorName is reached in two steps: payment to TMS_Subcontractor through
        ' SubcontractorID, then to the Creditor's Name through CreditorID.
        Dim lSubPaymentID As Long = Add(typConnection, "INSERT INTO [SubcontractorPaymentHeader] ([PaymentNo], [SubcontractorID]) VALUES ('SP-4', @p0)", lSubcontractorID)
        Assert.Equal("SP-4 / Bolts Ltd", Merge(typConnection, sFolder, EnumEmailAndExportType.SubcontractorPayment, "MAILMERGE_SUBCONTRACTOR_PAYMENT", lSubPaymentID, "PaymentNo", "SubcontractorName"))

        ' Orders: a sales quote and its pro-forma, a sales order's pro-forma, a stock order, a cancelled customer order.
        Dim lQuoteID As Long = Add(typConnection, "INSERT INTO [SalesOrder_Quote] ([OrderNo], [CustomerID]) VALUES ('Q-12', @p0)", lDebtorID)
        Assert.Equal("Q-12 / Acme Pty Ltd", Merge(typConnection, sFolder, EnumEmailAndExportType.SalesOrderQuote, "MAILMERGE_SALES_QUOTE", lQuoteID, "OrderNo", "CustomerName"))
        ' The pro-forma of a quote is a different e-mail type that uses the same statement and the
        ' same quote ID. A second template is inserted for it.
        Assert.Equal("Q-12", Merge(typConnection, sFolder, EnumEmailAndExportType.ProFormaInvoice_SalesQuote, "MAILMERGE_SALES_QUOTE", lQuoteID, "OrderNo"))
        Dim lSalesOrderID As Long = Add(typConnection, "INSERT INTO [SalesOrder] ([OrderNo], [CustomerID]) VALUES ('SO-5', @p0)", lDebtorID)
        ' DebtorCode is expected to be the debtor's DebtorNo.
        Assert.Equal("SO-5 / ACME", Merge(typConnection, sFolder, EnumEmailAndExportType.ProFormaInvoice_SalesOrder, "MAILMERGE_SALES_ORDER", lSalesOrderID, "OrderNo", "DebtorCode"))
        Dim lStockOrderID As Long = Add(typConnection, "INSERT INTO [StockOrder] ([OrderNo], [SupplierName], [DeliveryDocketNo]) VALUES ('ST-6', 'Bolts Ltd', 'DD-9')")
        ' The stock order links to no debtor or creditor. Both values come from its own row.
        Assert.Equal("ST-6 / DD-9", Merge(typConnection, sFolder, EnumEmailAndExportType.StockOrder, "MAILMERGE_STOCK_ORDER", lStockOrderID, "OrderNo", "DeliveryDocketNo"))
        Dim lCustomerOrderID As Long = Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [CustomerID]) VALUES ('CO-7', @p0)", lDebtorID)
        ' The cancelled customer order reaches DebtorName through CustomerID.
        Assert.Equal("CO-7 / Acme Pty Ltd", Merge(typConnection, sFolder, EnumEmailAndExportType.CustomerOrderCancelled, "MAILMERGE_CUSTOMER_ORDER", lCustomerOrderID, "OrderNo", "DebtorName"))

        ' Transport: pre-deliveries, a consignment's pickup notice and in-transit alerts, a manifest's non-scanned alert.
        Dim lManifestID As Long = Add(typConnection, "INSERT INTO [TMS_Manifest] ([ManifestNumber]) VALUES ('M-15')")
        Dim lConfirmID As Long = Add(typConnection, "INSERT INTO [TMS_PreDeliveryConfirmation] ([SenderReceiverID], [ManifestID], [BookedWith]) VALUES (@p0, @p1, 'Sam')", lReceiverID, lManifestID)
        ' ManifestNumber is reached through ManifestID, and ReceiverName through SenderReceiverID
        ' from the SenderReceiver row's Name.
        Assert.Equal("M-15 / Widget Shop / Sam", Merge(typConnection, sFolder, EnumEmailAndExportType.PreDeliveryConfirmation, "MAILMERGE_PRE_DELIVERY_CONFIRMATION", lConfirmID, "ManifestNumber", "ReceiverName", "BookedWith"))
        Dim lPreDeliveryID As Long = Add(typConnection, "INSERT INTO [TMS_CNPreDelivery] ([SenderReceiverID], [BookedWith]) VALUES (@p0, 'Kim')", lReceiverID)
        ' A consignment pre-delivery has no manifest. ReceiverCode comes from the SenderReceiver
        ' row's Code.
        Assert.Equal("SHOP / Kim", Merge(typConnection, sFolder, EnumEmailAndExportType.ConsignPreDelivery, "MAILMERGE_CONSIGNMENT_PRE_DELIVERY", lPreDeliveryID, "ReceiverCode", "BookedWith"))
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [DebtorID], [SenderName], [ReceiverName]) VALUES ('CN200', @p0, 'Acme Depot', 'Widget Shop')", lDebtorID)
        ' Three e-mail types share one statement and one consignment. Each pass inserts another
        ' template, and all three are expected to give the same text.
        For Each eType In {EnumEmailAndExportType.PickupNotification, EnumEmailAndExportType.Consignment_InTransit_Alert, EnumEmailAndExportType.Consignment_Pickup_InTransit_Alert}
            Assert.Equal("CN200 / Acme Depot / Widget Shop", Merge(typConnection, sFolder, eType, "MAILMERGE_CONSIGNMENT_ALERT", lConsignmentID, "Consignment_Number", "SenderName", "ReceiverName"))
        Next
        ' The manifest's own ID is the reference. Only its number is merged.
        Assert.Equal("M-15", Merge(typConnection, sFolder, EnumEmailAndExportType.ManifestNonScannedConsignmentAlert, "MAILMERGE_MANIFEST_NON_SCANNED", lManifestID, "ManifestNumber"))

        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub PalletLoadMailMergesItsCustomerAndTheCompany()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        Dim lDebtorID As Long = AddDebtor(typConnection)
        ' CompanyName again comes from the DOCUMENT_COMPANY_INFO_FIELD_MATCH parameter row.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('DOCUMENT_COMPANY_INFO_FIELD_MATCH', 'CompanyName', 'Acme Logistics')"))
        Dim lLoadID As Long = Add(typConnection, "INSERT INTO [WMS_PalletLoad] ([LoadNo], [CustomerID], [NumPallets]) VALUES ('PL-2', @p0, 4)", lDebtorID)

        ' NumPallets is numeric, and it is expected to be merged as plain text: 4.
        Dim sText As String = Merge(typConnection, sFolder, EnumEmailAndExportType.PalletLoad, "MAILMERGE_PALLET_LOAD", lLoadID, "LoadNo", "NumPallets", "DebtorName", "CompanyName")

        Assert.Equal("PL-2 / 4 / Acme Pty Ltd / Acme Logistics", sText)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub ProofOfDeliveryMailMergesWhoSignedForTheConsignment()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareFolder(typConnection)
        ' DateSigned is stored but not merged. ReceivedBy is reached from the consignment through
        ' PODID.
        Dim lPODID As Long = Add(typConnection, "INSERT INTO [TMS_POD] ([ReceivedBy], [DateSigned]) VALUES ('J. Smith', '2026-05-03 14:00:00')")
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [ReceiverName], [PODID]) VALUES ('CN300', 'Widget Shop', @p0)", lPODID)

        Dim sText As String = Merge(typConnection, sFolder, EnumEmailAndExportType.Consignment_POD, "MAILMERGE_CONSIGNMENT_POD", lConsignmentID, "Consignment_Number", "ReceiverName", "ReceivedBy")

        Assert.Equal("CN300 / Widget Shop / J. Smith", sText)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

End Class
