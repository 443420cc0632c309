''' <summary>
''' The e-mail queue run (clsEmailLog): queued lines are built into mails from their template (an
''' RTF file in the EMAIL_TEMPLATE folder of DirectoryConfig) and left Pending for the sender.
''' </summary>
Public Class EmailQueueTests

    ''' <summary>Adds one row of a parameter list whose NumField1 holds the enum value, and returns its ID.</summary>
    Private Shared Function AddEnumParam(typConnection As clsConnectionVars, sParam As String, sCode As String, iEnum As Integer, Optional sTextField1 As String = "") As Long
        ' Inserts the parameter row with its Code reused as Description, the enum value in
        ' NumField1 and the optional text in TextField1; the Assert stops the test at once if
        ' ExecSQL reports failure.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES (@Param, @Code, @Code, @Enum, @Text)",
                                                       New Hashtable From {{"@Param", sParam}, {"@Code", sCode}, {"@Enum", iEnum}, {"@Text", sTextField1}}))
        ' Identity is read straight after the insert, with no other statement on the connector in
        ' between, so it is the ID of the row just added.
        Dim lID As Long = typConnection.dbcConnector.Identity
        Return lID
    End Function

    ''' <summary>The statuses of the queue, and the EMAIL_TEMPLATE folder holding the template file of the given template ID.</summary>
    Private Shared Function PrepareQueue(typConnection As clsConnectionVars) As String
        ' The GUID in "N" format gives a new folder name for each call, so tests never share or
        ' overwrite each other's template files.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "EmailQueueTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        ' Finds the DIRECTORY_TYPE parameter whose Code is EMAIL_TEMPLATE; its ID is the key the
        ' directory configuration is stored under.
        Dim lTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
        ' Points the EMAIL_TEMPLATE directory type at the new temp folder, which is where the
        ' tests write each template's "<template ID>.RTF" body file.
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lTypeID, .DirectoryPath = sFolder}, typConnection))
        ' Returned so the caller can write template files into the folder and delete it at the
        ' end.
        Return sFolder
    End Function

    <Fact>
    Public Sub CrmReminderIsBuiltFromItsTemplateAndLeftPendingForTheAssignedUser()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection)
        ' The returned ID becomes the template's TemplateForID, which ties the template to CRM
        ' note reminders.
        Dim lMailTypeID As Long = EmailJobsTests.MailingType(typConnection, EnumEmailAndExportType.CRM_Notes, "MAILMERGE_CRM_NOTES")
        ' Takes the ID of the CRM_NOTES_TYPE parameter whose NumField1 equals the Debtor enum
        ' value, not the enum value itself.
        Dim lNoteTypeID As Long = clsParamVar.GetID(typConnection, "CRM_NOTES_TYPE", CRM_NotesType.Debtor, ManageParameters.ReturnTypes.NumField1)
        ' Two users are needed: one is assigned to the note and the other is its manager, so the
        ' test can check who receives the mail and who is copied.
        Assert.True(db.ExecSQL("INSERT INTO [User] ([Username], [Name], [Email]) VALUES ('ANNA', 'Anna Lee', 'anna@example.test'), ('BOB', 'Bob Stone', 'bob@example.test')"))
        Dim typNote As New cls_CRM_Notes With {.TxnDate = #2026-06-17#, .Detail = "Call about the renewal", .NotesTypeID = lNoteTypeID,
                                               .AssignedToUserID = clsUser.GetUserID("ANNA", typConnection), .ManagerID = clsUser.GetUserID("BOB", typConnection)}
        Assert.True(clsCRM_Notes.InsertCRM_Notes(typNote, typConnection))
        ' The note is read back so that the ID and TxnNo set by the insert are available for
        ' queuing and for the subject check.
        typNote = clsCRM_Notes.GetCRM_Notes(typNote.ID, typConnection)
        ' The queue runs in a signed-in session.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typNote.ManagerID)
        ' The <<NOTETXNNO>> placeholder in the subject is replaced by the note's TxnNo, which the
        ' assertion on the Subject column checks.
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "CRM reminder", .TemplateForID = lMailTypeID, .Sender = "crm@example.test",
                                                               .Subject = "Reminder <<NOTETXNNO>>", .Active = 1, .Filename = "", .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        ' The body file is named after the template ID the insert just assigned, so it can only be
        ' written after InsertEmailTemplate.
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".RTF"), "{\rtf1\ansi Please call the customer.}")
        Dim objLog As New clsEmailLog(typConnection)

        ' The order matters: EmailCRMReminder only queues the line, and CreateOutstandingEmail
        ' then builds the subject, body and addresses from the template.
        Assert.True(New clsEmailLog.CRM_Notes(typConnection).EmailCRMReminder(typNote.ID, typNote.TxnNo))
        Assert.True(objLog.CreateOutstandingEmail())

        Dim tblLines As DataTable = db.GetDataSet("SELECT [ID], [Subject], [Sender], [CC], [StatusID], [Emailbody] FROM [EmailLogLines]").Tables(0)
        Assert.Equal(1, tblLines.Rows.Count)
        Assert.Equal("Reminder " & typNote.TxnNo, tblLines.Rows(0)("Subject").ToString)
        Assert.Equal("crm@example.test", tblLines.Rows(0)("Sender").ToString)
        ' The manager's address goes to CC, while the assigned user's address is stored as the
        ' recipient in EmailLogLineAddress.
        Assert.Equal("bob@example.test", tblLines.Rows(0)("CC").ToString)
        ' The line is pending as the queue reads it: by the status row's ID.
        Assert.Equal(CLng(tblLines.Rows(0)("ID")), CLng(clsEmailLogLines.GetEmailLogLinesByStatus(EnumEmailLogDetailStatus.Pending, typConnection).Tables(0).Rows(0)("ID")))
        ' Contains rather than Equal, because the stored body is produced from the RTF file and
        ' only its text is certain to appear in it.
        Assert.Contains("Please call the customer.", tblLines.Rows(0)("Emailbody").ToString)
        Assert.Equal({"anna@example.test"}, db.GetDataSet("SELECT [EmailAddress] FROM [EmailLogLineAddress] WHERE [EmailLogLineID] = " & CLng(tblLines.Rows(0)("ID"))).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The per-test template folder is removed so temp files do not build up.
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub AttachmentOfALineIsStoredAndSavedBackToDisk()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A unique .pdf path in the temp folder, so parallel or repeated runs never collide.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "EmailQueueTests-" & Guid.NewGuid().ToString("N") & ".pdf")
        ' The bytes are arbitrary; the test only needs the saved copy to match them byte for byte.
        File.WriteAllBytes(sFile, {37, 80, 68, 70, 0, 255})
        ' The content is read through GetFileContent, so that method is exercised along with the
        ' storage round trip.
        Dim bytContent As Byte() = clsEmailLogLinesAttachment.GetFileContent(sFile, typConnection)

        ' 7 is used directly as the line ID, and this test creates no EmailLogLines row. FileSzie
        ' is set to the byte length that was read.
        Assert.True(clsEmailLogLinesAttachment.InsertEmailLogLinesAttachment(New cls_EmailLogLinesAttachment With {.EmaiLlogLinesID = 7, .FileName = "INV-42.pdf", .FileSzie = bytContent.Length, .Attachment = bytContent}, typConnection))
        ' Read back by line ID, so the bytes written to disk next come from the database, not from
        ' the array held in memory.
        Dim typRead As cls_EmailLogLinesAttachment = clsEmailLogLinesAttachment.GetEmailLogLinesAttachment_EmailLogLinesID(7, typConnection)
        ' Saves next to the original under a ".copy" suffix, so both files can be compared and
        ' then deleted.
        Assert.True(clsEmailLogLinesAttachment.SaveToLocalDisk(sFile & ".copy", typRead.Attachment, typConnection))

        Assert.Equal("INV-42.pdf", typRead.FileName)
        Assert.Equal(File.ReadAllBytes(sFile), File.ReadAllBytes(sFile & ".copy"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        File.Delete(sFile)
        File.Delete(sFile & ".copy")
    End Sub

    <Fact>
    Public Sub SmsTemplateIsSavedAndADocumentsSmsIsLoggedOnceWithItsLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The EMAILLOG_STATUS ID for Pending is reused both for the SMS line's status and to check
        ' the SMS log's status.
        Dim lPendingID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Pending, ManageParameters.ReturnTypes.NumField1)
        Dim lTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.Consignment_ForDebtor, ManageParameters.ReturnTypes.NumField1)
        ' The <<CONNOTE>> placeholder is stored as it stands; the assertion on the message
        ' confirms it is not resolved when the template is saved.
        Dim typTemplate As New cls_SMSTemplate With {.TemplateName = "Delivery", .TemplateForID = lTypeID, .Message = "Your goods <<CONNOTE>> are on their way", .SMSSetupID = 2}

        Assert.True(clsSMSTemplate.InsertSMSTemplate(typTemplate, typConnection))
        ' The filter is passed as a raw WHERE clause that is appended to the query.
        Dim typReadTemplate As cls_SMSTemplate = clsSMSTemplate.GetSMSTemplate(" WHERE [TemplateName] = 'Delivery'", typConnection)
        Assert.True(clsSMSLog.CreateSMSLog(EnumEmailAndExportType.Consignment_ForDebtor, 42, typConnection, 7))
        ' Logging the same document type, document 42 and value 7 a second time must not add a
        ' second header; the SMSLog row count confirms there is just one.
        Assert.True(clsSMSLog.CreateSMSLog(EnumEmailAndExportType.Consignment_ForDebtor, 42, typConnection, 7))
        Dim typLog As cls_SMSLog = clsSMSLog.GetSMSLog(" WHERE [DocumentID] = 42", typConnection)
        ' The line hangs off the single log found by DocumentID and starts as attempt number 1.
        Assert.True(clsSMSLogLine.InsertSMSLogLine(New cls_SMSLogLine With {.SMSLogID = typLog.ID, .TelephoneNo = "0400 000 000", .StatusID = lPendingID, .AttemptNumber = 1}, typConnection))
        Dim typLine As cls_SMSLogLine = clsSMSLogLine.GetSMSLogLine(" WHERE [SMSLogID] = " & typLog.ID, typConnection)

        Assert.Equal("Your goods <<CONNOTE>> are on their way", typReadTemplate.Message)
        Assert.True(clsSMSTemplate.SMSTemplateExistsForType(lTypeID, typConnection))
        ' With the template's own ID passed in, the check returns False even though a template
        ' exists for the type, so the given ID is not counted against itself.
        Assert.False(clsSMSTemplate.IsExist_TemplateFor(lTypeID, typReadTemplate.ID, typConnection))
        Assert.Equal(1, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [SMSLog]").Tables(0).Rows.Count)
        Assert.Equal(lTypeID, typLog.DocumentTypeID)
        Assert.Equal(lPendingID, typLog.StatusID)
        Assert.Equal("0400 000 000", typLine.TelephoneNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub HeaderIsCompleteOnceEveryLineIsCompletedOrCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' Only the directory configuration is needed here; the folder path it returns is not used.
        PrepareQueue(typConnection)
        Dim lCompleteID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Complete, ManageParameters.ReturnTypes.NumField1)
        Dim lInProgressID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.InProgress, ManageParameters.ReturnTypes.NumField1)
        ' Creates a header and one line for invoice 42 with reference INV-42. The line's ID is
        ' then read back, because CreateEmailLog returns only success.
        Assert.True(clsEmailLog.CreateEmailLog(EnumEmailLogRunType.Invoice, 42, typConnection, EnumEmailLogDetailRunType.Invoice, "INV-42"))
        Dim lHeaderID As Long = CLng(db.GetDataSet("SELECT [ID] FROM [EmailLogHeader]").Tables(0).Rows(0)(0))
        Dim lLineID As Long = CLng(db.GetDataSet("SELECT [ID] FROM [EmailLogLines]").Tables(0).Rows(0)(0))
        ' The second line is copied from the first, so it shares the same header and starts in the
        ' same status.
        Assert.True(db.ExecSQL("INSERT INTO [EmailLogLines] ([HeaderID], [RefID], [RefNo], [StatusID]) SELECT [HeaderID], 43, 'INV-43', [StatusID] FROM [EmailLogLines] WHERE [ID] = @ID", New Hashtable From {{"@ID", lLineID}}))
        Dim lSecondLineID As Long = db.Identity
        Dim objLog As New clsEmailLog(typConnection)
        ' The header status is read again each time the lambda is called, so every assertion sees
        ' the state after the step before it.
        Dim fnHeaderStatus = Function() CLng(db.GetDataSet("SELECT [StatusID] FROM [EmailLogHeader]").Tables(0).Rows(0)(0))

        Assert.True(objLog.ManuallyComplete_EmailLog(lLineID))
        ' One line is still open, so completing the other leaves the header InProgress.
        Assert.Equal(lInProgressID, fnHeaderStatus())
        Assert.True(objLog.CancelEmail(lSecondLineID))
        ' A cancelled line counts as finished: once the last open line is cancelled, the header
        ' becomes Complete.
        Assert.Equal(lCompleteID, fnHeaderStatus())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ACancelledMailResentIsQueuedAgainForItsAddresses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        PrepareQueue(typConnection)
        Dim lCompleteID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Complete, ManageParameters.ReturnTypes.NumField1)
        Dim lInProgressID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.InProgress, ManageParameters.ReturnTypes.NumField1)
        Assert.True(clsEmailLog.CreateEmailLog(EnumEmailLogRunType.Invoice, 42, typConnection, EnumEmailLogDetailRunType.Invoice, "INV-42"))
        Dim lLineID As Long = CLng(db.GetDataSet("SELECT [ID] FROM [EmailLogLines]").Tables(0).Rows(0)(0))
        ' A recipient address is attached to the line so the test can check that a resend carries
        ' it over.
        Assert.True(db.ExecSQL("INSERT INTO [EmailLogLineAddress] ([EmailAddress], [EmailLogLineID], [StatusID]) VALUES ('accounts@acme.test', @ID, 0)", New Hashtable From {{"@ID", lLineID}}))
        Dim objLog As New clsEmailLog(typConnection)
        Dim fnHeaderStatus = Function() CLng(db.GetDataSet("SELECT [StatusID] FROM [EmailLogHeader]").Tables(0).Rows(0)(0))
        Assert.True(objLog.CancelEmail(lLineID))
        ' With its only line cancelled, the header is already Complete before the resend.
        Assert.Equal(lCompleteID, fnHeaderStatus())

        ' Resending adds a new line instead of reopening the cancelled one, which is why the query
        ' selects the line whose ID differs.
        Assert.True(objLog.ResendEmail(lLineID))
        Dim drResent As DataRow = db.GetDataSet("SELECT [ID], [RefNo], [StatusID] FROM [EmailLogLines] WHERE [ID] <> @ID", New Hashtable From {{"@ID", lLineID}}).Tables(0).Rows(0)
        Assert.Equal("INV-42", drResent("RefNo").ToString)
        ' GetValue returns the Pending status ID as a string, so it is compared with the column's
        ' string form.
        Assert.Equal(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID), drResent("StatusID").ToString)
        Assert.Equal("accounts@acme.test", db.GetDataSet("SELECT [EmailAddress] FROM [EmailLogLineAddress] WHERE [EmailLogLineID] = @ID", New Hashtable From {{"@ID", drResent("ID")}}).Tables(0).Rows(0)(0).ToString)
        ' The new pending line reopens the header, moving it from Complete back to InProgress.
        Assert.Equal(lInProgressID, fnHeaderStatus())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DebtorStatementIsBuiltForItsPeriodAndLeftPendingForTheDebtorsAddressOfTheTemplatesType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection)
        Dim lMailTypeID As Long = EmailJobsTests.MailingType(typConnection, EnumEmailAndExportType.DebtorStatement, "MAILMERGE_DEBTOR_STATEMENT")
        ' An ACCOUNTS e-mail type with NumField1 0; the template below asks for this type as its
        ' receiver.
        Dim lAccountsID As Long = AddEnumParam(typConnection, "EMAIL_TYPE", "ACCOUNTS", 0)
        Assert.True(db.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('ACME', 'Acme Pty Ltd')"))
        Dim lDebtorID As Long = db.Identity
        ' The debtor has one address of the ACCOUNTS type and one untyped default address, so the
        ' test shows which one the template's receiver type selects.
        For Each typEmail In {New cls_Email With {.EmailTypeID = lAccountsID, .ReferenceID = lDebtorID, .ReferenceType = ReferenceType.DEBTOR, .EmailAddress = "accounts@acme.test"},
                              New cls_Email With {.EmailTypeID = 0, .ReferenceID = lDebtorID, .ReferenceType = ReferenceType.DEBTOR, .EmailAddress = "info@acme.test", .IsDefault = 1}}
            Assert.True(db.ExecSQL(clsEmail.GetSQL_SaveEmail(typEmail, typConnection)))
        Next
        ' The period row's ID and its period text are both passed to EmailDebtorStatement; the
        ' text is what fills <<STATEMENTMONTH>>.
        Assert.True(db.ExecSQL("INSERT INTO [FMS_GL_Calendar] ([GLPeriod]) VALUES ('202603')"))
        Dim lPeriodID As Long = db.Identity
        ' ReceiverEmailTypeID limits the recipients to addresses of the ACCOUNTS type, and the
        ' Filename pattern becomes the attachment name.
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "Statement", .TemplateForID = lMailTypeID, .Sender = "accounts@example.test", .ReceiverEmailTypeID = lAccountsID,
                                                               .Subject = "Statement <<STATEMENTMONTH>> for <<CUSTOMERNAME>>", .Active = 1, .Filename = "<<CUSTOMERNO>>_<<STATEMENTMONTH>>", .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".RTF"), "{\rtf1\ansi Your statement is attached.}")

        Assert.True(New clsEmailLog.DebtorStatement(typConnection).EmailDebtorStatement(lDebtorID, lPeriodID, "202603"))
        Assert.True(New clsEmailLog(typConnection).CreateOutstandingEmail())

        Dim tblLines As DataTable = clsEmailLogLines.GetEmailLogLinesByStatus(EnumEmailLogDetailStatus.Pending, typConnection).Tables(0)
        Assert.Equal(1, tblLines.Rows.Count)
        Assert.Equal("Statement 202603 for Acme Pty Ltd", tblLines.Rows(0)("Subject").ToString)
        ' The filename pattern is filled with the debtor number and the period text, and ".pdf" is
        ' appended; the result is stored in TextField3.
        Assert.Equal("ACME_202603.pdf", db.GetDataTable("SELECT [TextField3] FROM [EmailLogLines]").Rows(0)(0).ToString)
        ' Only the ACCOUNTS address is used, even though the other address is marked default.
        Assert.Equal({"accounts@acme.test"}, db.GetDataTable("SELECT [EmailAddress] FROM [EmailLogLineAddress]").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub InvoiceIsBuiltFromItsTemplateAndLeftPendingForItsCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection)
        Dim lMailTypeID As Long = EmailJobsTests.MailingType(typConnection, EnumEmailAndExportType.Invoice, "MAILMERGE_INVOICE")
        ' Takes the ID of the INVOICE_RECORD_TYPE parameter whose NumField1 equals the Invoice
        ' enum value; it goes into Type_InvCred.
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "INVOICE_RECORD_TYPE", eInvoiceRecordType.Invoice, ManageParameters.ReturnTypes.NumField1)
        Assert.True(db.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('ACME', 'Acme Pty Ltd')"))
        Dim lDebtorID As Long = db.Identity
        ' The debtor has only a default, untyped address, and the invoice template names no
        ' receiver type.
        Assert.True(db.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lDebtorID, .ReferenceType = ReferenceType.DEBTOR, .EmailAddress = "accounts@acme.test", .IsDefault = 1}, typConnection)))
        Assert.True(db.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [Type_InvCred], [TotalAmount]) VALUES ('INV-9', @Debtor, @Type, 110)",
                               New Hashtable From {{"@Debtor", lDebtorID}, {"@Type", lInvoiceTypeID}}))
        Dim lInvoiceID As Long = db.Identity
        ' Subject and filename both use <<INVOICENO>>: "Invoice <<INVOICENO>>" becomes "Invoice
        ' INV-9", and "INV_<<INVOICENO>>" becomes "INV_INV-9" before ".pdf" is added.
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "Invoice", .TemplateForID = lMailTypeID, .Sender = "accounts@example.test",
                                                               .Subject = "Invoice <<INVOICENO>>", .Active = 1, .Filename = "INV_<<INVOICENO>>", .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".RTF"), "{\rtf1\ansi Your invoice is attached.}")

        ' The invoice's ID and number are passed separately; the line is only queued here and is
        ' built by CreateOutstandingEmail on the next line.
        Assert.True(New clsEmailLog.Invoice(typConnection).EmailInvoice(lInvoiceID, "INV-9"))
        Assert.True(New clsEmailLog(typConnection).CreateOutstandingEmail())

        Dim tblLines As DataTable = clsEmailLogLines.GetEmailLogLinesByStatus(EnumEmailLogDetailStatus.Pending, typConnection).Tables(0)
        Assert.Equal(1, tblLines.Rows.Count)
        Assert.Equal("Invoice INV-9", tblLines.Rows(0)("Subject").ToString)
        Assert.Equal("INV_INV-9.pdf", db.GetDataTable("SELECT [TextField3] FROM [EmailLogLines]").Rows(0)(0).ToString)
        ' With no receiver type on the template, the debtor's default address is the one
        ' recipient.
        Assert.Equal({"accounts@acme.test"}, db.GetDataTable("SELECT [EmailAddress] FROM [EmailLogLineAddress]").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

End Class
