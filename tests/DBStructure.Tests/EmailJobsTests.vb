''' <summary>
''' The e-mail builders of the queue run that EmailQueueTests leaves: the generic builder (a
''' customer order's despatch docket) and the other documents' own builders.
''' </summary>
Public Class EmailJobsTests

    ''' <summary>Adds one row of a parameter list whose NumField1 holds the enum value, and returns its ID.</summary>
    Friend Shared Function AddEnumParam(typConnection As clsConnectionVars, sParam As String, sCode As String, iEnum As Integer, Optional sTextField1 As String = "") As Long
        ' The Description column gets the same value as Code. NumField1 holds the enum value that
        ' lookups by NumField1 later match on.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES (@Param, @Code, @Code, @Enum, @Text)",
                                                       New Hashtable From {{"@Param", sParam}, {"@Code", sCode}, {"@Enum", iEnum}, {"@Text", sTextField1}}))
        ' Identity is read right after the insert, so it is that new Param row's ID.
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>The shipped EXPORT_MAILING_TYPE row of a mailing type, which names the shipped mail-merge statement sTextField1 (TextField1); returns its ID.</summary>
    Friend Shared Function MailingType(typConnection As clsConnectionVars, eType As EnumEmailAndExportType, sTextField1 As String) As Long
        ' The list is reset before it is read by NumField1 twice below.
        clsParamVar.Reset(typConnection, "EXPORT_MAILING_TYPE")
        ' The test fails here if the shipped row of this mailing type no longer names the expected
        ' mail-merge statement in TextField1.
        Assert.Equal(sTextField1, clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", ManageParameters.ReturnTypes.NumField1, CInt(eType), ManageParameters.ReturnTypes.TextField1, False, False))
        ' The ID returned is that of the EXPORT_MAILING_TYPE row whose NumField1 equals the enum
        ' value; templates are tied to this ID.
        Return clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", eType, ManageParameters.ReturnTypes.NumField1)
    End Function

    ''' <summary>The statuses of the queue, the run types of one document, and the EMAIL_TEMPLATE folder.</summary>
    Friend Shared Function PrepareQueue(typConnection As clsConnectionVars, eRunType As EnumEmailLogRunType, eDetailRunType As EnumEmailLogDetailRunType) As String
        ' A new GUID makes the folder unique for each call, so tests never share or overwrite
        ' template bodies.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "EmailJobsTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        ' The EMAIL_TEMPLATE directory type is looked up by its Code, and the temp folder is saved
        ' as its path. This is where the builders find template bodies.
        Dim lTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lTypeID, .DirectoryPath = sFolder}, typConnection))
        ' The caller keeps the folder, and AssertQueued deletes it after its checks pass.
        Return sFolder
    End Function

    ''' <summary>An active template for the mailing type, with its RTF body in the template folder.</summary>
    Friend Shared Sub AddTemplate(typConnection As clsConnectionVars, sFolder As String, lMailTypeID As Long, sSubject As String, sFilename As String)
        ' Active = 1 makes the template usable. Subject and Filename may carry <<FIELD>>
        ' placeholders, which the queue run replaces with the document's values.
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = sSubject, .TemplateForID = lMailTypeID, .Sender = "office@example.test",
                                                               .Subject = sSubject, .Active = 1, .Filename = sFilename, .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        ' The body file is named after the template's ID, which exists only after
        ' InsertEmailTemplate. So this write has to come after the insert.
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".RTF"), "{\rtf1\ansi Please find the document attached.}")
    End Sub

    ''' <summary>The mailing type of a document with its mail-merge statement, and its template.</summary>
    Friend Shared Sub AddMailing(typConnection As clsConnectionVars, sFolder As String, eType As EnumEmailAndExportType, sMergeName As String, sSubject As String, sFilename As String)
        ' The mailing type's ID, found through its enum value, becomes the template's
        ' TemplateForID.
        AddTemplate(typConnection, sFolder, MailingType(typConnection, eType, sMergeName), sSubject, sFilename)
    End Sub

    ''' <summary>A creditor, prospect or debtor with one default e-mail address; returns its ID.</summary>
    Friend Shared Function AddAccount(typConnection As clsConnectionVars, eType As ReferenceType, sAddress As String) As Long
        Dim db = typConnection.dbcConnector
        ' Each account type goes into its own table with fixed codes and names. Any type other
        ' than creditor or prospect is stored as a debtor.
        Select Case eType
            Case ReferenceType.CREDITOR
                Assert.True(db.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('SUPP', 'Supplies Ltd')"))
            Case ReferenceType.PROSPECT
                Assert.True(db.ExecSQL("INSERT INTO [Prospect] ([ProspectNo], [ProspectName]) VALUES ('P-1', 'Newco Pty Ltd')"))
            Case Else
                Assert.True(db.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('ACME', 'Acme Pty Ltd')"))
        End Select
        ' Identity is taken before the e-mail row is saved, because that insert would replace it.
        Dim lID As Long = db.Identity
        ' EmailTypeID 0 with IsDefault 1 stores the address as the account's default, and the
        ' tests expect the queued line to be sent to that address.
        Assert.True(db.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lID, .ReferenceType = eType, .EmailAddress = sAddress, .IsDefault = 1}, typConnection)))
        Return lID
    End Function

    ''' <summary>Runs the queue and checks that it left one pending line with this subject, file name and address, and no error.</summary>
    Friend Shared Sub AssertQueued(typConnection As clsConnectionVars, sFolder As String, sSubject As String, sFilename As String, sAddress As String, Optional sFileColumn As String = "TextField3")
        Dim db = typConnection.dbcConnector
        ' The queue run turns the queued document into log lines, each with its addresses.
        Assert.True(New clsEmailLog(typConnection).CreateOutstandingEmail())
        Dim tblLines As DataTable = clsEmailLogLines.GetEmailLogLinesByStatus(EnumEmailLogDetailStatus.Pending, typConnection).Tables(0)
        ' Exactly one pending line is expected. A second line would mean the document was queued
        ' twice or for two receivers.
        Assert.Equal(1, tblLines.Rows.Count)
        Assert.Equal(sSubject, tblLines.Rows(0)("Subject").ToString)
        ' Documents keep their file name in different columns: TextField3 by default, and
        ' TextField1, RefNo or NumField1 for the others. The caller names the column.
        Assert.Equal(sFilename, db.GetDataTable("SELECT [" & sFileColumn & "] FROM [EmailLogLines]").Rows(0)(0).ToString)
        ' Comparing against a one-element array checks that exactly one address row exists and
        ' that it is this address.
        Assert.Equal({sAddress}, db.GetDataTable("SELECT [EmailAddress] FROM [EmailLogLineAddress]").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The folder is removed only when every assertion above passes; a failed test leaves it in
        ' the temp path.
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub ACustomerOrdersDespatchDocketIsBuiltByTheGenericBuilderForTheCustomerOfTheOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.CustomerOrder, EnumEmailLogDetailRunType.CustomerOrder)
        ' The DEBTOR row of CRM_REFERENCE_TYPE carries ReferenceType.DEBTOR in NumField1. Its ID
        ' becomes the mailing type's receiver type below.
        Dim lDebtorTypeID As Long = AddEnumParam(typConnection, "CRM_REFERENCE_TYPE", "DEBTOR", ReferenceType.DEBTOR)
        ' The mailing type's statement names the document's receiver (NumField4), and its flag sends it through the generic builder.
        Assert.True(db.ExecSQL("INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('CUSTOMER_ORDER_RECEIVER', 'SELECT [CustomerID] AS [ReceiverID] FROM [CustomerOrder] WHERE [ID] = %DocumentID%', 'Customer order receiver')"))
        ' The statement's ID is stored in NumField4 so the builder can run it, with %DocumentID%
        ' replaced by the order's ID.
        Dim lStatementID As Long = db.Identity
        ' NumField3 sets the receiver's reference type, NumField4 sets the receiver statement, and
        ' FlagField1 = 1 routes the order through the generic builder.
        Assert.True(db.ExecSQL("UPDATE [Param] SET [NumField3] = @Receiver, [NumField4] = @Statement, [FlagField1] = 1 WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @Enum",
                               New Hashtable From {{"@Enum", CInt(EnumEmailAndExportType.CustomerOrder)}, {"@Receiver", lDebtorTypeID}, {"@Statement", lStatementID}}))
        ' AddTemplate is used directly because this mailing type's statement is set by the update
        ' above, not checked against a shipped name.
        AddTemplate(typConnection, sFolder, clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.CustomerOrder, ManageParameters.ReturnTypes.NumField1), "Order <<ORDERNO>> despatched", "Docket_<<ORDERNO>>")
        Dim lDebtorID As Long = AddAccount(typConnection, ReferenceType.DEBTOR, "orders@acme.test")
        Assert.True(db.ExecSQL("INSERT INTO [CustomerOrder] ([OrderNo], [CustomerID], [Reference]) VALUES ('CO-7', @Debtor, 'PO 55')", New Hashtable From {{"@Debtor", lDebtorID}}))

        ' Identity here is still the CustomerOrder row just inserted, because nothing was inserted
        ' after it.
        Assert.True(New clsEmailLog.CustomerOrder(typConnection).EmailCustomerOrder(db.Identity, "PO 55"))

        ' <<ORDERNO>> becomes CO-7 in both the subject and the file name, and ".pdf" is added to
        ' the file name: "Docket_<<ORDERNO>>" gives "Docket_CO-7.pdf".
        AssertQueued(typConnection, sFolder, "Order CO-7 despatched", "Docket_CO-7.pdf", "orders@acme.test")
    End Sub

    <Fact>
    Public Sub APurchaseOrderIsMailedToItsSupplier()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.PurchaseOrder, EnumEmailLogDetailRunType.PurchaseOrder)
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.PurchaseOrder, "MAILMERGE_PURCHASE_ORDER", "Order <<ORDERNO>>", "PO_<<ORDERNO>>")
        Dim lCreditorID As Long = AddAccount(typConnection, ReferenceType.CREDITOR, "sales@supplies.test")
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo], [SupplierID]) VALUES ('PO-12', @Creditor)", New Hashtable From {{"@Creditor", lCreditorID}}))

        ' Identity is the PurchaseOrder row's ID. The order number is also passed in as text.
        Assert.True(New clsEmailLog.PurchaseOrder(typConnection).EmailPurchaseOrder(typConnection.dbcConnector.Identity, "PO-12"))

        AssertQueued(typConnection, sFolder, "Order PO-12", "PO_PO-12.pdf", "sales@supplies.test")
    End Sub

    <Fact>
    Public Sub ACreditorInvoiceIsMailedToItsCreditor()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.CreditorInvoice, EnumEmailLogDetailRunType.CreditorInvoice)
        ' <<CREDITORCODE>> resolves to SUPP, the code AddAccount gives every creditor. So the file
        ' name "<<CREDITORCODE>>_<<INVOICENO>>" becomes "SUPP_CI-3.pdf".
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.CreditorInvoice, "MAILMERGE_CREDITOR_INVOICE", "Invoice <<INVOICENO>> from <<CREDITORCODE>>", "<<CREDITORCODE>>_<<INVOICENO>>")
        Dim lCreditorID As Long = AddAccount(typConnection, ReferenceType.CREDITOR, "accounts@supplies.test")
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorInvoice] ([InvoiceNo], [CreditorID], [PurchaseOrderNo_FreeText]) VALUES ('CI-3', @Creditor, '')", New Hashtable From {{"@Creditor", lCreditorID}}))

        Assert.True(New clsEmailLog.CreditorInvoices(typConnection).EmailCreditorInvoice(typConnection.dbcConnector.Identity, "CI-3"))

        AssertQueued(typConnection, sFolder, "Invoice CI-3 from SUPP", "SUPP_CI-3.pdf", "accounts@supplies.test")
    End Sub

    <Fact>
    Public Sub ARemittanceAdviceIsMailedToThePaidCreditor()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.Remittance, EnumEmailLogDetailRunType.RemittanceAdvice)
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.Remittance, "MAILMERGE_REMITTANCE", "Remittance <<PAYMENTNO>>", "RA_<<PAYMENTNO>>")
        Dim lCreditorID As Long = AddAccount(typConnection, ReferenceType.CREDITOR, "accounts@supplies.test")
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_CreditorPaymentsHeader] ([PaymentNo], [CreditorID], [BatchReferenceNo]) VALUES ('PAY-8', @Creditor, '')", New Hashtable From {{"@Creditor", lCreditorID}}))

        ' The remittance builder takes a list of payment IDs, here holding only the payment header
        ' just inserted.
        Assert.True(New clsEmailLog.Remittance(typConnection).EmailRemittance(New List(Of Long) From {typConnection.dbcConnector.Identity}))

        AssertQueued(typConnection, sFolder, "Remittance PAY-8", "RA_PAY-8.pdf", "accounts@supplies.test")
    End Sub

    <Fact>
    Public Sub AStockOrderIsMailedToItsPrincipalsCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.StockOrder, EnumEmailLogDetailRunType.StockOrder)
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.StockOrder, "MAILMERGE_STOCK_ORDER", "Your order <<CUSTOMERREFERENCE>> has arrived", "SO_Receipt")
        Dim lDebtorID As Long = AddAccount(typConnection, ReferenceType.DEBTOR, "stores@acme.test")
        ' The debtor is reached through a principal: the stock order points to the WMS_Principal
        ' row, and that row points to the customer.
        Assert.True(db.ExecSQL("INSERT INTO [WMS_Principal] ([CustomerID]) VALUES (@Debtor)", New Hashtable From {{"@Debtor", lDebtorID}}))
        ' Identity is the principal's ID at this point. It becomes the stock order's ID once this
        ' insert runs.
        Assert.True(db.ExecSQL("INSERT INTO [StockOrder] ([OrderNo], [PrincipalID], [CustomerReference]) VALUES ('SO-4', @Principal, 'REF-77')", New Hashtable From {{"@Principal", db.Identity}}))

        ' Only the stock order's ID is passed; the receiver is found through its principal.
        Assert.True(New clsEmailLog.StockOrder(typConnection).EmailStockOrder(db.Identity))

        ' The file name has no placeholder, so only ".pdf" is added. This document keeps its file
        ' name in TextField1.
        AssertQueued(typConnection, sFolder, "Your order REF-77 has arrived", "SO_Receipt.pdf", "stores@acme.test", "TextField1")
    End Sub

    <Fact>
    Public Sub ASubcontractorsPaymentIsMailedToItsCreditor()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.SubcontractorPayment, EnumEmailLogDetailRunType.SubcontractorPayment)
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.SubcontractorPayment, "MAILMERGE_SUBCONTRACTOR_PAYMENT", "Payment <<PAYMENTNO>> for <<CREDITORCODE>>", "<<CREDITORCODE>>_<<PAYMENTNO>>")
        Dim lCreditorID As Long = AddAccount(typConnection, ReferenceType.CREDITOR, "driver@supplies.test")
        ' Like the stock order, the payment reaches its creditor through one more row, the
        ' TMS_Subcontractor that holds the CreditorID.
        Assert.True(db.ExecSQL("INSERT INTO [TMS_Subcontractor] ([CreditorID]) VALUES (@Creditor)", New Hashtable From {{"@Creditor", lCreditorID}}))
        Assert.True(db.ExecSQL("INSERT INTO [SubcontractorPaymentHeader] ([PaymentNo], [SubcontractorID]) VALUES ('SP-5', @Subcontractor)", New Hashtable From {{"@Subcontractor", db.Identity}}))

        Assert.True(New clsEmailLog.SubcontractorPayments(typConnection).EmailSubcontractorPayment(db.Identity, "SP-5"))

        ' CREDITORCODE comes from the creditor behind the subcontractor, which is SUPP.
        AssertQueued(typConnection, sFolder, "Payment SP-5 for SUPP", "SUPP_SP-5.pdf", "driver@supplies.test")
    End Sub

    <Fact>
    Public Sub ASalesQuoteForAProspectIsMailedToTheProspect()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.SalesOrder_Quote, EnumEmailLogDetailRunType.SalesOrder_Quote)
        ' Here <<CUSTOMERNAME>> resolves from the prospect's name, since the quote points to a
        ' prospect rather than a debtor.
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.SalesOrderQuote, "MAILMERGE_SALES_QUOTE", "Quote <<QUOTENO>> for <<CUSTOMERNAME>>", "Quote_<<QUOTENO>>")
        Dim lProspectID As Long = AddAccount(typConnection, ReferenceType.PROSPECT, "buyer@newco.test")
        Assert.True(db.ExecSQL("INSERT INTO [SalesOrder_Quote] ([OrderNo], [ProspectID]) VALUES ('Q-21', @Prospect)", New Hashtable From {{"@Prospect", lProspectID}}))

        Assert.True(New clsEmailLog.SalesOrder_Quote(typConnection).EmailSalesOrder_Quote(db.Identity, "Q-21"))

        AssertQueued(typConnection, sFolder, "Quote Q-21 for Newco Pty Ltd", "Quote_Q-21.pdf", "buyer@newco.test")
    End Sub

    <Fact>
    Public Sub AnOverdueSupportNoteIsRemindedOnceToTheUserItIsAllocatedTo()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.SupportNote, EnumEmailLogDetailRunType.SupportNote)
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.SupportNote_Overdue, "MAILMERGE_SUPPORT_NOTES", "Issue <<ISSUENO>> is overdue", "Issue_<<ISSUENO>>")
        ' The status IDs, including lStatusID_Open, are loaded from the database before the note
        ' refers to them.
        clsSupport_StatusVariables.LoadData(typConnection)
        Assert.True(db.ExecSQL("INSERT INTO [User] ([Username], [Name], [Email]) VALUES ('ANNA', 'Anna Lee', 'anna@example.test')"))
        ' The note is open and its follow-up date was two days ago, which makes it overdue. It is
        ' allocated to the user inserted above.
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Printer offline", .TxnDate = Today.AddDays(-10), .TxnTime = Today.AddDays(-10), .SupportLines = {},
                                                   .StatusID = clsSupport_StatusVariables.lStatusID_Open, .AllocatedToID = clsUser.GetUserID("ANNA", typConnection), .FollowupDate = Today.AddDays(-2)}
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, False, typConnection))
        Dim sIssues As String = ""

        ' The finder lists each note it reminds in sIssues, passed by reference.
        Assert.True(clsSupportEmail.FindSupportIssuesThatNeedReminders(sIssues, typConnection))
        Assert.Equal("Support Note: " & typNote.TxnNo & " Desc: Printer offline", sIssues)
        ' A note reminded once is not reminded again.
        sIssues = ""
        Assert.True(clsSupportEmail.FindSupportIssuesThatNeedReminders(sIssues, typConnection))
        ' The second call finds nothing, showing that the first call marked the note as reminded.
        Assert.Equal("", sIssues)
        ' The queue runs in a signed-in session.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typNote.AllocatedToID)

        ' <<ISSUENO>> becomes the note's TxnNo, which InsertSupport_Notes assigned.
        AssertQueued(typConnection, sFolder, "Issue " & typNote.TxnNo & " is overdue", "Issue_" & typNote.TxnNo & ".pdf", "anna@example.test")
    End Sub

    <Fact>
    Public Sub AnOverdueTaskOfAnOpenIssueIsMailedToItsAssigneeAndTheIssuesOwner()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.SupportNote, EnumEmailLogDetailRunType.SupportNote)
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.SupportNote_Overdue, "MAILMERGE_SUPPORT_NOTES", "Issue <<ISSUENO>> is overdue", "Issue_<<ISSUENO>>")
        clsSupport_StatusVariables.LoadData(typConnection)
        Dim lCodeID As Long = AddEnumParam(typConnection, "SUPPORT_TASK_CODE", "ONSITE", 0)
        Assert.True(db.ExecSQL("INSERT INTO [User] ([Username], [Name], [Email]) VALUES ('ANNA', 'Anna Lee', 'anna@example.test'), ('BOB', 'Bob Stone', 'bob@example.test')"))
        ' The estimated completion date is five days ahead, so the issue itself is not overdue;
        ' only its task is.
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Printer offline", .TxnDate = Today.AddDays(-10), .TxnTime = Today.AddDays(-10), .SupportLines = {},
                                                   .StatusID = clsSupport_StatusVariables.lStatusID_Open, .AllocatedToID = clsUser.GetUserID("ANNA", typConnection), .EstCompDate = Today.AddDays(5)}
        ' The task is assigned to BOB and its follow-up date was yesterday, which is what makes it
        ' overdue.
        typNote.SupportTasks.Add(0, New cls_SupportTask With {.Detail = "Replace the cable", .CodeID = lCodeID, .AssignedTo = clsUser.GetUserID("BOB", typConnection), .FollowUpDate = Today.AddDays(-1)})
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, False, typConnection))
        Dim sIssues As String = ""

        ' Unlike the support note test, this finder reports the overdue task, with its detail, in
        ' sIssues.
        Assert.True(clsIssuesEmail.FindIssuesAndTasksThatAreOverdue(sIssues, typConnection))
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typNote.AllocatedToID)
        Assert.True(New clsEmailLog(typConnection).CreateOutstandingEmail())

        Assert.Equal("Issue Note: " & typNote.TxnNo & " Task Detail: Replace the cable", sIssues)
        ' Single fails unless the task produced exactly one pending line, even though two people
        ' are addressed.
        Dim drLine As DataRow = clsEmailLogLines.GetEmailLogLinesByStatus(EnumEmailLogDetailStatus.Pending, typConnection).Tables(0).Rows.Cast(Of DataRow).Single
        Assert.Equal("Issue " & typNote.TxnNo & " is overdue", drLine("Subject").ToString)
        Assert.Contains("Assigned To: Bob Stone", drLine("Emailbody").ToString)
        ' Ordered by ID, the task's assignee comes first and the issue's allocated user second,
        ' both on the same line.
        Assert.Equal({"bob@example.test", "anna@example.test"}, db.GetDataTable("SELECT [EmailAddress] FROM [EmailLogLineAddress] ORDER BY [ID]").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub AnOverdueIssueWithNoAllocatedUserIsStillReminded()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        clsSupport_StatusVariables.LoadData(typConnection)
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Printer offline", .TxnDate = Today.AddDays(-10), .TxnTime = Today.AddDays(-10), .SupportLines = {},
                                                   .StatusID = clsSupport_StatusVariables.lStatusID_Open, .EstCompDate = Today.AddDays(-2)}
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, False, typConnection))
        Dim sIssues As String = ""

        ' This test runs without PrepareQueue or a template.
        Assert.True(clsIssuesEmail.FindIssuesAndTasksThatAreOverdue(sIssues, typConnection))

        Assert.Equal("Issue Note: " & typNote.TxnNo & " Issue Description: Printer offline", sIssues)
        ' The body is read straight from EmailLogLines. The allocated-to field is empty, so the
        ' label is followed directly by the line break.
        Assert.Contains("Allocated To: <br>", typConnection.dbcConnector.GetDataTable("SELECT [Emailbody] FROM [EmailLogLines]").Rows(0)(0).ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACancelledCustomerOrderIsMailedToItsCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.CustomerOrderCancelled, EnumEmailLogDetailRunType.CustomerOrderCancelled)
        ' The file name template is empty. This document is checked through RefNo instead, which
        ' holds the customer reference.
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.CustomerOrderCancelled, "MAILMERGE_CUSTOMER_ORDER", "Your order <<CUSTOMERREFERENCE>> is cancelled", "")
        Dim lDebtorID As Long = AddAccount(typConnection, ReferenceType.DEBTOR, "orders@acme.test")
        Assert.True(db.ExecSQL("INSERT INTO [CustomerOrder] ([OrderNo], [CustomerID], [CustomerReference]) VALUES ('CO-8', @Debtor, 'PO 56')", New Hashtable From {{"@Debtor", lDebtorID}}))

        Assert.True(New clsEmailLog.CustomerOrderCancelled(typConnection).EmailCustomerOrderCancelled(db.Identity, "PO 56"))

        ' RefNo holds "PO 56", the customer reference passed to the builder, not a generated file
        ' name.
        AssertQueued(typConnection, sFolder, "Your order PO 56 is cancelled", "PO 56", "orders@acme.test", "RefNo")
    End Sub

    <Fact>
    Public Sub APalletLoadIsMailedToTheConfiguredAddresses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.PalletLoad, EnumEmailLogDetailRunType.PalletLoad)
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.PalletLoad, "MAILMERGE_PALLET_LOAD", "Pallet load <<LOADNO>>", "Load_<<LOADNO>>")
        ' The PALLET_LOAD_EMAIL row's Description holds the recipient address. Active = 1 marks it
        ' for use.
        Assert.True(db.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [Active]) VALUES ('PALLET_LOAD_EMAIL', 'DESPATCH', 'despatch@example.test', 1)"))
        Assert.True(db.ExecSQL("INSERT INTO [WMS_PalletLoad] ([LoadNo]) VALUES ('PL-3')"))

        ' A pallet load has no account of its own, so the receivers come from the
        ' PALLET_LOAD_EMAIL rows.
        Assert.True(New clsEmailLog.PalletLoad(typConnection).EmailPalletLoad(New List(Of Long) From {db.Identity}))

        AssertQueued(typConnection, sFolder, "Pallet load PL-3", "Load_PL-3.pdf", "despatch@example.test")
    End Sub

    <Fact>
    Public Sub TheMailServerAndItsLimitsAreTheSystemPreferences()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' SMTP_SERVER keeps its value in TextField1, while the time and send limits keep theirs in
        ' NumField1.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [NumField1]) VALUES ('SYS_PREFERENCES', 'SMTP_SERVER', 'Mail server', 'mail.example.test', 0), ('SYS_PREFERENCES', 'EMAIL_TIMELIMIT', 'Seconds per run', '', 30), ('SYS_PREFERENCES', 'EMAIL_SENDLIMIT', 'Mails per run', '', 100)"))

        ' The settings are read once per process; a caller that changed them reads them again.
        clsEmailServer.Initialise(typConnection, True)

        Assert.Equal("mail.example.test", clsEmailServer.GetSMTPServer(typConnection))
        Assert.Equal(30, clsEmailServer.GetEmailTimeLimit(typConnection))
        Assert.Equal(100, clsEmailServer.GetEmailSendLimit(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AQueuedSmsIsFilledFromItsTemplateAndAddressedToTheDocumentsMobileInTheSitesFormat()
        ' A database of its own is created because the run closes its connection. The database
        ' name is kept so it can be reached again afterwards.
        Dim sDatabase As String = TestDatabase.CreateDatabase()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect(sDatabase)
        Dim db = typConnection.dbcConnector
        ' The mailing type's Value names the statement that lists the document's mobile numbers.
        Assert.True(db.ExecSQL("INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('CUSTOMER_ORDER_MOBILES', 'SELECT [DestinationTelephoneNo] AS [TelephoneNo] FROM [CustomerOrder] WHERE [ID] = %DocumentID%', 'Customer order mobiles')"))
        ' The mailing type's Value holds the statement's ID as text, taken from Identity right
        ' after the statement insert.
        Assert.True(db.ExecSQL("UPDATE [Param] SET [Value] = @Statement WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @Enum",
                               New Hashtable From {{"@Enum", CInt(EnumEmailAndExportType.CustomerOrder)}, {"@Statement", CStr(db.Identity)}}))
        ' <<OrderNo>> in the message is filled from the customer order when the run processes the
        ' log.
        Assert.True(clsSMSTemplate.InsertSMSTemplate(New cls_SMSTemplate With {.TemplateName = "Shipped", .TemplateForID = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.CustomerOrder, ManageParameters.ReturnTypes.NumField1), .Message = "Order <<OrderNo>> has shipped"}, typConnection))
        ' For AU, a number starting with the Description prefix has it replaced by TextField1. So
        ' "0400 111 222" becomes "61400 111 222".
        Assert.True(db.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('MOBILE_FORMATS', 'AU', '0', '61')"))
        Assert.True(db.ExecSQL("INSERT INTO [CustomerOrder] ([OrderNo], [DestinationTelephoneNo]) VALUES ('CO-7', '0400 111 222')"))
        Dim lOrderID As Long = db.Identity
        ' CreateSMSLog queues the order's message, which ProcessSMSLog then fills and addresses.
        Assert.True(clsSMSLog.CreateSMSLog(EnumEmailAndExportType.CustomerOrder, lOrderID, typConnection))
        ' The handler is kept in a variable so its message history can still be read after the
        ' run.
        Dim chlHandler = typConnection.chlHandler

        ' The run fills and addresses the messages, sends those of a configured provider, and closes its connection.
        Call New clsSendSMS().ProcessSMSLog(typConnection)

        ' A fresh connection to the same database reads the results, because the run's connection
        ' is closed by then.
        Dim dbRead = TestDatabase.Connect(sDatabase).dbcConnector
        Assert.Equal("Order CO-7 has shipped", dbRead.GetDataTable("SELECT [Message] FROM [SMSLog]").Rows(0)(0).ToString)
        Assert.Equal({"61400 111 222"}, dbRead.GetDataTable("SELECT [TelephoneNo] FROM [SMSLogLine]").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASalesOrdersProFormaInvoiceIsMailedToItsCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.ProFormaInvoice_SalesOrder, EnumEmailLogDetailRunType.ProFormaInvoice_SalesOrder)
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.ProFormaInvoice_SalesOrder, "MAILMERGE_SALES_ORDER", "Pro forma invoice <<ORDERNO>>", "PF_<<ORDERNO>>")
        Dim lDebtorID As Long = AddAccount(typConnection, ReferenceType.DEBTOR, "accounts@acme.test")
        ' BackOrderNo '1' is appended to the order number, so <<ORDERNO>> renders as SO-5-1.
        Assert.True(db.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [BackOrderNo], [CustomerID]) VALUES ('SO-5', '1', @Debtor)", New Hashtable From {{"@Debtor", lDebtorID}}))

        Assert.True(New clsEmailLog.ProFormaInvoice_SalesOrder(typConnection).EmailProFormaInvoice_SalesOrder(db.Identity, "SO-5"))

        AssertQueued(typConnection, sFolder, "Pro forma invoice SO-5-1", "PF_SO-5-1.pdf", "accounts@acme.test")
    End Sub

    <Fact>
    Public Sub ADocumentTemplateLetterIsMergedAndMailedToTheDebtor()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.Document_Template, EnumEmailLogDetailRunType.Document_Template)
        ' The folder is also registered as the DOCUMENT_TEMPLATE directory, where this builder
        ' looks for its letter body.
        Dim lTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "DOCUMENT_TEMPLATE").ID
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lTypeID, .DirectoryPath = sFolder}, typConnection))
        Dim typTemplate As New cls_DocumentTemplate With {.Template_Code = "OVERDUE", .Template_Name = "Overdue reminder", .Subject = "Account <<DEBTORNO>> is overdue", .Sender = "accounts@example.test"}
        Assert.True(clsDocumentTemplate.InsertDocumentTemplate(typTemplate, typConnection))
        ' The template is read back by its code so that typTemplate carries the ID assigned on
        ' insert.
        typTemplate = clsDocumentTemplate.GetDocumentTemplate(" WHERE [Template_Code] = 'OVERDUE'", typConnection)
        ' The letter body is named after Template_Code, not after the template's ID as e-mail
        ' templates are.
        File.WriteAllText(Path.Combine(sFolder, "OVERDUE.RTF"), "{\rtf1\ansi Please pay your account.}")
        Dim lDebtorID As Long = AddAccount(typConnection, ReferenceType.DEBTOR, "accounts@acme.test")

        Assert.True(New clsEmailLog.DocumentTemplate(typConnection).EmailDocumentTemplate(typTemplate.ID, lDebtorID))

        ' NumField1 of the line holds the document template's ID. <<DEBTORNO>> resolves to the
        ' debtor's ACME.
        AssertQueued(typConnection, sFolder, "Account ACME is overdue", CStr(typTemplate.ID), "accounts@acme.test", "NumField1")
    End Sub

    <Fact>
    Public Sub ARejectedImportedOrderIsMailedToItsCustomerWithTheFileItCameIn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.RejectedCustomerOrder, EnumEmailLogDetailRunType.RejectedCustomerOrder)
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.RejectedCustomerOrder, "MAILMERGE_REJECTED_CUSTOMER_ORDER", "Order <<CUSTOMERREFERENCE>> in <<FILENAME>> was rejected", "")
        Dim lDebtorID As Long = AddAccount(typConnection, ReferenceType.DEBTOR, "orders@acme.test")
        ' The order is never saved. Its customer, reference and customer reference come straight
        ' from this object.
        Dim typOrder As New cls_CustomerOrder With {.CustomerID = lDebtorID, .Reference = "R-1", .CustomerReference = "PO 57"}

        ' The name of the rejected file is passed to the builder, which fills <<FILENAME>> with
        ' it.
        Assert.True(New clsEmailLog.RejectedCustomerOrder(typConnection).EmailRejectedOrder(typOrder, "orders_0612.csv", 0))

        ' RefNo holds the order's Reference, R-1, not its customer reference.
        AssertQueued(typConnection, sFolder, "Order PO 57 in orders_0612.csv was rejected", "R-1", "orders@acme.test", "RefNo")
    End Sub

    <Fact>
    Public Sub AnInvoicesConsignmentSummaryIsMailedToItsCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.ConsignInvoiceCustSummary, EnumEmailLogDetailRunType.ConsignInvoiceCustSummary)
        ' The file name template already ends in ".pdf", and the expected name has the extension
        ' only once: "Summary_INV-10.pdf".
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.ConsignInvoiceCustSummary, "MAILMERGE_CONSIGNMENT_INVOICE_SUMMARY", "Consignments on invoice <<INVOICENO>>", "Summary_<<INVOICENO>>.pdf")
        Dim lDebtorID As Long = AddAccount(typConnection, ReferenceType.DEBTOR, "accounts@acme.test")
        Assert.True(db.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [TotalAmount]) VALUES ('INV-10', @Debtor, 250)", New Hashtable From {{"@Debtor", lDebtorID}}))

        Assert.True(New clsEmailLog.Invoice(typConnection).EmailInvoiceCustSummary(db.Identity, "INV-10"))

        AssertQueued(typConnection, sFolder, "Consignments on invoice INV-10", "Summary_INV-10.pdf", "accounts@acme.test")
    End Sub

    <Fact>
    Public Sub TheCustomerOrderImportExceptionsAreMailedToTheRecipientsOfTheirScheduledTask()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.CustomerOrderImportExceptions, EnumEmailLogDetailRunType.CustomerOrderImportExceptions)
        AddMailing(typConnection, sFolder, EnumEmailAndExportType.CustomerOrderImportExceptions, "MAILMERGE_CO_IMPORT_EXCEPTIONS", "Order import exceptions", "Exceptions")
        ' The recipient setting is a TASKSCHEDULECONFIG row. Its ID ties the schedule's config
        ' value to it.
        Dim lRecipientsID As Long = AddEnumParam(typConnection, "TASKSCHEDULECONFIG", "CO_IMPEXCEP_RECIPIENTS", 0)
        Dim typSchedule As New cls_TaskSchedule(typConnection) With {.ScheduleName = "Import exceptions", .Description = "Nightly import exceptions"}
        typSchedule.TaskFrequency.ScheduleType = eTaskScheduleType.RunManuallyOnRequest
        ' The config value lists two addresses separated by a semicolon, and each becomes its own
        ' address row.
        typSchedule.TaskScheduleConfig.Add(New cls_TaskScheduleConfig With {.TaskConfigID = lRecipientsID, .ConfigValue = "orders@example.test;sales@example.test"})
        Assert.True(clsTaskSchedule.SaveTaskSchedule(typSchedule, typConnection, False))

        ' The builder is given the saved schedule's ID, from which it reads the recipients.
        Assert.True(New clsEmailLog.SendCOImportExceptions(typConnection).EmailCOImportExceptions(typSchedule.ID, "Nightly import exceptions"))
        Assert.True(New clsEmailLog(typConnection).CreateOutstandingEmail())

        Dim drLine As DataRow = clsEmailLogLines.GetEmailLogLinesByStatus(EnumEmailLogDetailStatus.Pending, typConnection).Tables(0).Rows.Cast(Of DataRow).Single
        Assert.Equal("Order import exceptions", drLine("Subject").ToString)
        ' For this document NumField1 holds the attachment type, which is expected to be CSV.
        Assert.Equal(CInt(eEmailAttachFileType.CSV), CInt(db.GetDataTable("SELECT [NumField1] FROM [EmailLogLines]").Rows(0)(0)))
        ' Ordered by ID, the addresses keep the order they had in the config value.
        Assert.Equal({"orders@example.test", "sales@example.test"}, db.GetDataTable("SELECT [EmailAddress] FROM [EmailLogLineAddress] ORDER BY [ID]").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

End Class
