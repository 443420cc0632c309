''' <summary>
''' The services' jobs: support task edits and reminders, and debtor document mail options from their templates.
''' </summary>
Public Class ServicesMailOptionsAndRemindersTests

    ''' <summary>The template folder, the Invoice mailing type every debtor template lookup checks, and one active template of a type; returns the folder.</summary>
    Private Shared Function AddDebtorTemplate(typConnection As clsConnectionVars, eType As EnumEmailAndExportType, sStatementName As String, sSubject As String, sFilename As String, Optional sFolder As String = "") As String
        Dim db = typConnection.dbcConnector
        ' An empty sFolder marks a test's first template. That call creates the folder, saves it
        ' as the EMAIL_TEMPLATE directory and points the Invoice mailing type at
        ' MAILMERGE_INVOICE. A second call passes the returned folder back, which skips all three
        ' steps, so both templates share one folder and one directory config row.
        If sFolder = "" Then
            ' The GUID in "N" form (32 hex digits, no hyphens) gives each run a folder of its own.
            ' Each calling test deletes the folder with its contents at the end.
            sFolder = Path.Combine(Path.GetTempPath(), "ServicesMailOptionsAndRemindersTests-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(sFolder)
            ' The directory type is looked up by its code, so the saved config row belongs to the
            ' EMAIL_TEMPLATE type. The body file written below is placed in this path.
            Dim lDirectoryTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
            Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lDirectoryTypeID, .DirectoryPath = sFolder}, typConnection))
            ' This update runs whatever eType is, so it also runs when the first template is a
            ' ServiceInvoice or a pro forma template.
            Assert.True(db.ExecSQL("UPDATE [Param] SET [Value] = 'MAILMERGE_INVOICE' WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @Enum", New Hashtable From {{"@Enum", CInt(EnumEmailAndExportType.Invoice)}}))
        End If
        ' For Invoice the statement name is forced to MAILMERGE_INVOICE, whatever the caller
        ' passed, so it matches the Value set above. Other types use the caller's name, for
        ' example MAILMERGE_SALES_ORDER for the pro forma invoice.
        Dim lTypeID As Long = EmailJobsTests.MailingType(typConnection, eType, If(eType = EnumEmailAndExportType.Invoice, "MAILMERGE_INVOICE", sStatementName))
        ' The subject also serves as the template name. Placeholders such as <<INVOICENO>> stay in
        ' Subject and Filename for the printing-option lookups to fill.
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = sSubject, .Sender = "accounts@example.test", .Subject = sSubject, .Active = 1, .Filename = sFilename, .DefaultPath = "", .TemplateForID = lTypeID}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        ' The body file is written after the insert because its name is the template's ID plus
        ' ".rtf", so it depends on the ID set during the insert. The tests later look for this
        ' sentence in Email.Body.
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".rtf"), "{\rtf1\ansi Please find the document attached.}")
        Return sFolder
    End Function

    ''' <summary>
    ''' A debtor's invoice and service invoice each offer their mail from their own template: the subject and file name
    ''' carry the invoice and customer numbers, and the debtor's default address receives it.
    ''' </summary>
    <Fact>
    Public Sub ADebtorsInvoiceAndServiceInvoiceOfferTheirMailFromTheirOwnTemplates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' The first call creates the template folder, and the test keeps the returned path for the
        ' second template and for the cleanup.
        Dim sFolder As String = AddDebtorTemplate(typConnection, EnumEmailAndExportType.Invoice, "MAILMERGE_INVOICE", "Invoice <<INVOICENO>> for <<CUSTOMERNO>>", "INV_<<INVOICENO>>")
        ' Passing sFolder skips the folder and Param setup, so the ServiceInvoice template sits
        ' beside the Invoice template in the same folder.
        AddDebtorTemplate(typConnection, EnumEmailAndExportType.ServiceInvoice, "MAILMERGE_INVOICE", "Service invoice <<INVOICENO>>", "SRV_<<INVOICENO>>", sFolder)
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "accounts@acme.test")
        ' CustCode 'ACME' is the value that replaces <<CUSTOMERNO>>, and InvoiceNo 'INV-7'
        ' replaces <<INVOICENO>>.
        Assert.True(db.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [CustCode]) VALUES ('INV-7', @Debtor, 'ACME')", New Hashtable From {{"@Debtor", lDebtorID}}))
        ' Identity is read straight after the header insert, before any other insert, so it holds
        ' the header's ID.
        Dim lInvoiceID As Long = db.Identity

        ' Both lookups take the same header ID. Only the template type differs, which is why the
        ' two subjects and file names differ.
        Dim typInvoice As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorInvoicePrintingOption(lInvoiceID, typConnection)
        Dim typService As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorServiceInvoicePrintingOption(lInvoiceID, typConnection)

        ' Worked example: "Invoice <<INVOICENO>> for <<CUSTOMERNO>>" with INV-7 and ACME becomes
        ' "Invoice INV-7 for ACME", and "INV_<<INVOICENO>>" becomes "INV_INV-7". The three values
        ' are compared as one array.
        Assert.Equal({"Invoice INV-7 for ACME", "accounts@acme.test", "INV_INV-7"}, {typInvoice.Email.Subject, typInvoice.Email.Receiver, typInvoice.ExportOptions.Filename})
        Assert.Equal({"Service invoice INV-7", "accounts@acme.test", "SRV_INV-7"}, {typService.Email.Subject, typService.Email.Receiver, typService.ExportOptions.Filename})
        Assert.Contains("Please find the document attached.", typInvoice.Email.Body)
        ' An empty history means the handler recorded no messages during either lookup.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The recursive delete also removes the template .rtf files written into the folder.
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>A service invoice's export file name carries the customer number its template names, cleaned of characters a file name cannot hold.</summary>
    <Fact>
    Public Sub AServiceInvoicesExportFileNameCarriesTheCustomerNumber()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = AddDebtorTemplate(typConnection, EnumEmailAndExportType.ServiceInvoice, "MAILMERGE_INVOICE", "Service invoice <<INVOICENO>>", "SRV_<<INVOICENO>>_<<CUSTOMERNO>>")
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "accounts@acme.test")
        ' The slash in 'AC/ME' is the character the file name cannot hold.
        ' "SRV_<<INVOICENO>>_<<CUSTOMERNO>>" would give "SRV_INV-8_AC/ME", and the expected
        ' "SRV_INV-8_ACME" shows the slash is dropped rather than replaced.
        Assert.True(db.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [CustCode]) VALUES ('INV-8', @Debtor, 'AC/ME')", New Hashtable From {{"@Debtor", lDebtorID}}))

        ' db.Identity is passed directly. The account was added before the header, so the last
        ' identity is the header's ID.
        Dim typService As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorServiceInvoicePrintingOption(db.Identity, typConnection)

        Assert.Equal("SRV_INV-8_ACME", typService.ExportOptions.Filename)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>A sales order's pro forma invoice offers its mail from its template, named by the order and back-order numbers, to the order's customer.</summary>
    <Fact>
    Public Sub ASalesOrdersProFormaInvoiceOffersItsMailToTheOrdersCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' The pro forma type is bound to the MAILMERGE_SALES_ORDER statement name rather than the
        ' invoice one.
        Dim sFolder As String = AddDebtorTemplate(typConnection, EnumEmailAndExportType.ProFormaInvoice_SalesOrder, "MAILMERGE_SALES_ORDER", "Pro forma <<DOCUMENTNO>>", "PF_<<DOCUMENTNO>>")
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "buyer@acme.test")
        ' BackOrderNo is stored as the text '2', and it becomes part of the document number.
        Assert.True(db.ExecSQL("INSERT INTO [SalesOrder] ([OrderNo], [BackOrderNo], [CustomerID]) VALUES ('SO100', '2', @Debtor)", New Hashtable From {{"@Debtor", lDebtorID}}))

        Dim typOptions As Print_Preview.PrintingOptions = clsPrintingOption.GetProFormaInvoicePrintingOption(db.Identity, False, typConnection)

        ' <<DOCUMENTNO>> becomes the order number and back-order number joined by a hyphen: SO100
        ' and 2 give "SO100-2", in both the subject and the file name.
        Assert.Equal({"Pro forma SO100-2", "buyer@acme.test", "PF_SO100-2"}, {typOptions.Email.Subject, typOptions.Email.Receiver, typOptions.ExportOptions.Filename})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' A support task loaded on its own, given a new follow-up date and saved with its note (the task named in the update list),
    ''' is updated in place and its reminders start again.
    ''' </summary>
    <Fact>
    Public Sub ASupportTaskGivenANewFollowUpDateIsSavedWithItsNoteAndItsRemindersRestart()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' The note is built with an empty SupportLines array, so only the task is saved with it.
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Printer offline", .TxnDate = Today, .TxnTime = Today, .SupportLines = {}}
        ' The new task is keyed 0 because it has no stored ID yet. Its follow-up date is set to
        ' yesterday.
        typNote.SupportTasks.Add(0, New cls_SupportTask With {.Detail = "Replace the cable", .FollowUpDate = Today.AddDays(-1)})
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, False, typConnection))
        ' No WHERE clause is needed because only one task exists. Setting the counters above zero
        ' lets the test see them reset by the update.
        Assert.True(db.ExecSQL("UPDATE [SupportTask] SET [NumRemindersSent] = 2, [LastReminderSent] = GETDATE()"))
        Dim lTaskID As Long = CLng(db.GetDataTable("SELECT [ID] FROM [SupportTask]").Rows(0)(0))
        ' Loading the task by its ID gives an object that carries its stored ID rather than the 0
        ' key used at insert.
        Dim typTask As cls_SupportTask = clsSupportTask.GetSupportTask(lTaskID, typConnection)
        typTask.FollowUpDate = Today.AddDays(7)
        ' The dictionary is replaced with one keyed by the stored task ID. This key matches the ID
        ' named in the update list passed below.
        typNote.SupportTasks = New Dictionary(Of Long, cls_SupportTask) From {{lTaskID, typTask}}

        ' The final list names lTaskID as the task to update. The two False flags and the empty
        ' key-value list are passed as the call takes them.
        Assert.True(clsSupport_Notes.UpdateSupport_Notes(typNote, False, False, New List(Of KeyValuePair(Of String, String)), typConnection, New List(Of Long) From {lTaskID}))

        ' Single throws if the update added a second row instead of changing the existing one in
        ' place.
        Dim rowTask As DataRow = db.GetDataTable("SELECT [Detail], [FollowUpDate], [NumRemindersSent], [LastReminderSent] FROM [SupportTask]").Rows.Cast(Of DataRow).Single
        ' NumRemindersSent drops from the 2 set above back to 0, while Detail is kept as it was.
        Assert.Equal({"Replace the cable", "0"}, {rowTask("Detail").ToString, rowTask("NumRemindersSent").ToString})
        ' Only the date part is compared, since the stored value may carry a time of day.
        Assert.Equal(Today.AddDays(7), CDate(rowTask("FollowUpDate")).Date)
        ' A cleared LastReminderSent is accepted either as NULL or as Date.MinValue.
        Assert.True(IsDBNull(rowTask("LastReminderSent")) OrElse CDate(rowTask("LastReminderSent")) = Date.MinValue)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>An open note's overdue task is reminded once through the support reminders, and marked reminded.</summary>
    <Fact>
    Public Sub AnOpenNotesOverdueTaskIsRemindedOnceAndMarkedReminded()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' PrepareQueue returns the folder the queued support-note mail uses, and the test deletes
        ' it at the end.
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.SupportNote, EnumEmailLogDetailRunType.SupportNote)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.SupportNote_Overdue, "MAILMERGE_SUPPORT_NOTES", "Issue <<ISSUENO>> is overdue", "Issue_<<ISSUENO>>")
        ' LoadData runs before lStatusID_Open is read, so the note gets the loaded Open status ID.
        clsSupport_StatusVariables.LoadData(typConnection)
        ' No FollowupDate is set on this note, so only its task, which was due yesterday, is
        ' overdue.
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Printer offline", .TxnDate = Today.AddDays(-10), .TxnTime = Today.AddDays(-10), .SupportLines = {},
                                                   .StatusID = clsSupport_StatusVariables.lStatusID_Open}
        typNote.SupportTasks.Add(0, New cls_SupportTask With {.Detail = "Replace the cable", .FollowUpDate = Today.AddDays(-1)})
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, False, typConnection))
        Dim sIssues As String = ""

        ' sIssues is filled by reference with the reminders this run raised.
        Assert.True(clsSupportEmail.FindSupportIssuesThatNeedReminders(sIssues, typConnection))
        Dim sSecond As String = ""
        ' A second run straight after the first finds nothing to remind, because the first run
        ' marked the task as reminded.
        Assert.True(clsSupportEmail.FindSupportIssuesThatNeedReminders(sSecond, typConnection))

        ' TxnNo is read after the insert, so it holds the number the insert gave the note. The
        ' line format is "Support Note: <TxnNo> Task detail: <Detail>".
        Assert.Equal("Support Note: " & typNote.TxnNo & " Task detail: Replace the cable", sIssues)
        Assert.Equal("", sSecond)
        ' After two runs the count is 1, not 2.
        Assert.Equal(1, CInt(db.GetDataTable("SELECT [NumRemindersSent] FROM [SupportTask]").Rows(0)(0)))
        ' A single EmailLogLines row means one mail was queued across both runs.
        Assert.Equal(1, db.GetDataTable("SELECT [ID] FROM [EmailLogLines]").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>A note already reminded is not reminded again when its task falls overdue later; only the task is.</summary>
    <Fact>
    Public Sub ANoteRemindedOnceIsNotRemindedAgainWhenItsTaskFallsOverdue()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.SupportNote, EnumEmailLogDetailRunType.SupportNote)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.SupportNote_Overdue, "MAILMERGE_SUPPORT_NOTES", "Issue <<ISSUENO>> is overdue", "Issue_<<ISSUENO>>")
        clsSupport_StatusVariables.LoadData(typConnection)
        ' The note's follow-up date is two days ago, so the note itself is overdue.
        Dim typNote As New cls_Support_Notes With {.NoteDescription = "Printer offline", .TxnDate = Today.AddDays(-10), .TxnTime = Today.AddDays(-10), .SupportLines = {},
                                                   .StatusID = clsSupport_StatusVariables.lStatusID_Open, .FollowupDate = Today.AddDays(-2)}
        ' The task falls due in three days, so the first run names only the note, with the "Desc:"
        ' form.
        typNote.SupportTasks.Add(0, New cls_SupportTask With {.Detail = "Replace the cable", .FollowUpDate = Today.AddDays(3)})
        Assert.True(clsSupport_Notes.InsertSupport_Notes(typNote, False, typConnection))
        Dim sIssues As String = ""
        Assert.True(clsSupportEmail.FindSupportIssuesThatNeedReminders(sIssues, typConnection))
        Assert.Equal("Support Note: " & typNote.TxnNo & " Desc: Printer offline", sIssues)

        ' With one task, this unfiltered update moves it to yesterday, which makes it overdue.
        Assert.True(db.ExecSQL("UPDATE [SupportTask] SET [FollowUpDate] = @Date", New Hashtable From {{"@Date", Today.AddDays(-1)}}))
        Dim sSecond As String = ""
        Assert.True(clsSupportEmail.FindSupportIssuesThatNeedReminders(sSecond, typConnection))

        ' The second run reports only the task line, with no "Desc:" line for the note that was
        ' already reminded.
        Assert.Equal("Support Note: " & typNote.TxnNo & " Task detail: Replace the cable", sSecond)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>Orders read by a map's SQL source and written out as EDIFACT messages are marked exported by the map's update statement; other orders are not.</summary>
    <Fact>
    Public Sub OrdersReadByAnSqlSourceAndWrittenAsEdifactAreMarkedExported()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' This seeds the EDI_MESSAGE_NUMBER counter that the schema's [@MessageNumber] field draws
        ' on.
        Assert.True(db.ExecSQL("INSERT INTO [Param] ([Param], [Code], [NumField1]) VALUES ('SYSTEM_COUNTERS', 'EDI_MESSAGE_NUMBER', 41)"))
        ' PO9 is left out of the source query, so it is the order that must stay unexported.
        Assert.True(db.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo]) VALUES ('PO7'), ('PO8'), ('PO9')"))
        ' The PONumber alias is the column that the update statement's WHERE clause names. The
        ' assertion below shows the update is applied for each source row: PO7 and PO8 get an
        ' ExportedDate and PO9 does not.
        Dim dsSource As DataSet = db.GetDataSet("SELECT [OrderNo] AS [PONumber] FROM [PurchaseOrder] WHERE [OrderNo] IN ('PO7', 'PO8')")
        Dim dsOrders As New DataSet("DestinationDataSet")
        ' The Msg table gives the schema's [Msg.Ref] fields their values, with one row each for
        ' PO7 and PO8.
        Dim tblMsg = dsOrders.Tables.Add("Msg")
        tblMsg.Columns.Add("Ref")
        tblMsg.Rows.Add("PO7")
        tblMsg.Rows.Add("PO8")
        ' The schema is four lines joined by CRLF. It is empty of instructions, so the output
        ' comes from the schema and the datasets alone.
        Dim typDefinition As New clsDataMapDefinition With {.DestFileType = "EDIFACT", .DataMapInstructionText = "", .SourceFileType = "SQL",
            .SourceFileSQLUpdate = "UPDATE [PurchaseOrder] SET [ExportedDate] = GETDATE() WHERE [OrderNo] = [PONumber]",
            .DestFileSchema = String.Join(vbCrLf, {"-#Msg", "UNH+[@MessageNumber]+[Msg.Ref]'", "-#Msg.Summary", "UNT+[Msg.Ref]'"})}

        ' The returned text dataset is only checked for being non-null. The marking of exported
        ' orders is what the test asserts.
        Dim dsText As DataSet = New cls_DataMap().GetEDIFactDataset(typConnection, typDefinition, dsOrders, dsSource)

        Assert.NotNull(dsText)
        ' Ordering by OrderNo makes the array comparison independent of row order.
        Assert.Equal({"PO7", "PO8"}, db.GetDataTable("SELECT [OrderNo] FROM [PurchaseOrder] WHERE [ExportedDate] IS NOT NULL ORDER BY [OrderNo]").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A mapped dataset saved in the XSD format writes its schema beside the name given (a path as the product's folder settings join it, with "\").</summary>
    <Fact>
    Public Sub AMappedDatasetSavedAsXsdWritesItsSchemaBesideTheNameGiven()
        ' The test only builds this path and never creates the folder. Reading the schema back
        ' then deleting the folder shows the save created it.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "ServicesMailOptionsAndRemindersTests-" & Guid.NewGuid().ToString("N"))
        Dim dsOrders As New DataSet("DestinationDataSet")
        Dim tblOrder = dsOrders.Tables.Add("Order")
        tblOrder.Columns.Add("OrderNo")
        tblOrder.Columns.Add("Qty", GetType(Decimal))
        ' The file name ends in .xml even though the format requested is XSD.
        Dim sOut As String = sFolder & "\orders.xml"

        Assert.True(New cls_DataMap().SaveDatasetAsFile(dsOrders, sOut, "XSD"))

        Dim dsRead As New DataSet
        ' The schema is read from orders.XSD, the given name with its extension replaced by the
        ' upper-case format name.
        dsRead.ReadXmlSchema(sFolder & "\orders.XSD")
        File.Delete(sFolder & "\orders.XSD")
        Directory.Delete(sFolder, True)
        ' The column names keep their order, and Qty keeps its Decimal type, through the schema
        ' round trip.
        Assert.Equal({"OrderNo", "Qty"}, dsRead.Tables("Order").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        Assert.Equal(GetType(Decimal), dsRead.Tables("Order").Columns("Qty").DataType)
    End Sub

    ''' <summary>A debtor's service credit note offers its mail from the credit notes' template, kept on the application server: numbers in the subject and file name, the debtor's default address.</summary>
    <Fact>
    Public Sub ADebtorsServiceCreditNoteOffersItsMailFromTheCreditNotesTemplate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' The template directory is set to a server path, not to a local temporary folder.
        Dim lDirectoryTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lDirectoryTypeID, .DirectoryPath = "/srv/templates"}, typConnection))
        ' From here the template file is saved through this ServerInterface object rather than to
        ' the local disk.
        typConnection.chlHandler.ServerInterface = New FileServerStandIn
        ' The EMAIL_CREDIT_NOTE statement is registered with a title, and the next line points the
        ' CreditNotes mailing type at it.
        Assert.True(db.ExecSQL("INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('EMAIL_CREDIT_NOTE', 'SELECT [fms_invoiceheader].[InvoiceNo] FROM [FMS_InvoiceHeader]', 'Credit note')"))
        Assert.True(db.ExecSQL("UPDATE [Param] SET [Value] = 'EMAIL_CREDIT_NOTE' WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @Enum", New Hashtable From {{"@Enum", CInt(EnumEmailAndExportType.CreditNotes)}}))
        ' TemplateForID is found through the Param row whose NumField1 is the CreditNotes value,
        ' which is the row updated just above.
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "Credit", .TemplateForID = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.CreditNotes, ManageParameters.ReturnTypes.NumField1), .Sender = "accounts@example.test", .Subject = "Credit note <<CREDITNOTENO>> for <<CUSTOMERNO>>", .Active = 1, .Filename = "CN_<<CREDITNOTENO>>", .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        ' The file path joins "/srv/templates" and the template ID with "\", and ".rtf" is added.
        ' The body is stored as ASCII bytes.
        typConnection.chlHandler.ServerInterface.SaveFile(New SystemPublicInterface.cls_FileStructure With {.Filename = "/srv/templates\" & typTemplate.ID & ".rtf", .FileContent = System.Text.Encoding.ASCII.GetBytes("{\rtf1\ansi Your credit note is attached.}")})
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "accounts@acme.test")
        ' TotalAmount is negative (-25), as for a credit. CustCode 'ACME' fills <<CUSTOMERNO>>.
        Assert.True(db.ExecSQL("INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [CustCode], [TotalAmount]) VALUES ('SCN-3', @Debtor, 'ACME', -25)", New Hashtable From {{"@Debtor", lDebtorID}}))

        Dim typOptions As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorServiceCreditNotesPrintingOption(db.Identity, typConnection)

        ' Worked example: "Credit note <<CREDITNOTENO>> for <<CUSTOMERNO>>" with SCN-3 and ACME
        ' gives "Credit note SCN-3 for ACME", and the file name becomes "CN_SCN-3".
        Assert.Equal({"Credit note SCN-3 for ACME", "accounts@acme.test", "CN_SCN-3"}, {typOptions.Email.Subject, typOptions.Email.Receiver, typOptions.ExportOptions.Filename})
        Assert.Contains("Your credit note is attached.", typOptions.Email.Body)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Of two sync runs logged, the second is read back by its ID with its config and record count.</summary>
    <Fact>
    Public Sub ASyncRunsLogEntryIsReadBackByItsID()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsSyncLog.InsertSyncLog(typConnection, New cls_SyncConfig With {.ID = 6, .SyncStatus = SyncStatus.Completed, .RecordsUpdated = 14}, "Debtors synced"))
        Assert.True(clsSyncLog.InsertSyncLog(typConnection, New cls_SyncConfig With {.ID = 7, .SyncStatus = SyncStatus.Completed, .RecordsUpdated = 3}, "Products synced"))

        ' Identity is read after the second insert, so it holds the "Products synced" entry's ID.
        Dim typLog As cls_SyncLog = clsSyncLog.GetSyncLog(typConnection.dbcConnector.Identity, typConnection)

        ' Config 7 and count 3 prove the second entry, not the first, was read.
        Assert.Equal({7L, 3L}, {typLog.SyncConfigID, typLog.RecordsUpdated})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>Records added alone and then edited in place through their own Insert/Get/Update calls (their parents' saves replace them instead).</summary>
    <Fact>
    Public Sub AThirdPartyDocumentLineAddedAloneIsEditedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' ThirdPartyDocumentID 4 is set directly. The line is inserted on its own, with no
        ' document row inserted first.
        Assert.True(clsThirdPartyDocumentLine.InsertThirdPartyDocumentLine(New cls_ThirdPartyDocumentLine With {.ThirdPartyDocumentID = 4, .ProductNumber = "ABC", .Quantity = 2, .UnitPrice = 5, .SubTotal = 10, .TotalAmount = 11}, typConnection))
        ' The string overload takes a WHERE clause with a leading space. The ID overload is used
        ' further down.
        Dim typLine As cls_ThirdPartyDocumentLine = clsThirdPartyDocumentLine.GetThirdPartyDocumentLine(" WHERE [ThirdPartyDocumentID] = 4", typConnection)
        typLine.Quantity = 3
        typLine.SubTotal = 15

        Assert.True(clsThirdPartyDocumentLine.UpdateThirdPartyDocumentLine(typLine, typConnection))

        Dim typRead As cls_ThirdPartyDocumentLine = clsThirdPartyDocumentLine.GetThirdPartyDocumentLine(typLine.ID, typConnection)
        ' TotalAmount stays 11 even though SubTotal changed to 15, so the update writes the fields
        ' as they are given.
        Assert.Equal({"ABC", "3", "15", "11"}, {typRead.ProductNumber, CStr(typRead.Quantity), CStr(typRead.SubTotal), CStr(typRead.TotalAmount)})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A schedule-group link inserted on its own, then moved from group 2 to group 5 through its
    ''' own update call.
    ''' </summary>
    <Fact>
    Public Sub AScheduleGroupLinkAddedAloneIsMovedToAnotherGroup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsTaskScheduleGroups.InsertTaskScheduleGroups(New cls_TaskScheduleGroups With {.TaskScheduleID = 8, .ScheduledTaskGroupID = 2}, typConnection))
        ' The link is found by its TaskScheduleID, since the test does not hold its ID until this
        ' load.
        Dim typLink As cls_TaskScheduleGroups = clsTaskScheduleGroups.GetTaskScheduleGroups(" WHERE [TaskScheduleID] = 8", typConnection)
        typLink.ScheduledTaskGroupID = 5

        Assert.True(clsTaskScheduleGroups.UpdateTaskScheduleGroups(typLink, typConnection))

        ' Reading the link again by ID shows the update changed this row to group 5.
        Assert.Equal(5L, clsTaskScheduleGroups.GetTaskScheduleGroups(typLink.ID, typConnection).ScheduledTaskGroupID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A column mapping is inserted under its header, edited, and then listed through the header's
    ''' task, principal and format.
    ''' </summary>
    <Fact>
    Public Sub ATaskColumnMappingAddedAloneIsEditedAndListedUnderItsHeader()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The ORDER import column's TextField1, 'Order No', is what appears as ColumnOut in the
        ' listing below.
        Dim lColumnID As Long = TestDatabase.AddParam(typConnection, "IMPORT_COLUMNS", "ORDER", 0)
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [TextField1] = 'Order No' WHERE [ID] = " & lColumnID))
        ' ScheduledTaskID 9, PrincipalID 3 and "CSV" are the same three values passed to
        ' GetMappingColumnsDataView.
        Dim typHeader As New cls_TaskColumnMappingHeader With {.ScheduledTaskID = 9, .PrincipalID = 3, .FileFormat = "CSV"}
        Assert.True(clsTaskColumnMappingHeader.InsertTaskColumnMappingHeader(typHeader, typConnection))
        Assert.True(clsTaskColumnMapping.InsertTaskColumnMapping(New cls_TaskColumnMapping With {.HeaderID = typHeader.ID, .ColumnID = lColumnID, .ColumnIn = "PO"}, typConnection))
        Dim typMapping As cls_TaskColumnMapping = clsTaskColumnMapping.GetTaskColumnMapping(" WHERE [HeaderID] = " & typHeader.ID, typConnection)
        typMapping.ColumnIn = "PO Number"

        Assert.True(clsTaskColumnMapping.UpdateTaskColumnMapping(typMapping, typConnection))

        Assert.Equal("PO Number", clsTaskColumnMapping.GetTaskColumnMapping(typMapping.ID, typConnection).ColumnIn)
        Dim dvwMappings As DataView = clsTaskColumnMapping.GetMappingColumnsDataView(9, 3, "CSV", typConnection)
        ' Each row is rendered as ColumnOut=ColumnIn, which gives the single entry "Order No=PO
        ' Number".
        Assert.Equal({"Order No=PO Number"}, dvwMappings.Cast(Of DataRowView).Select(Function(r) r("ColumnOut").ToString & "=" & r("ColumnIn").ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A report header's date range is written from the checked from and to pickers of its screen.</summary>
    <Fact>
    Public Sub AReportHeadersDateRangeIsWrittenFromItsCheckedPickers()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' ShowCheckBox and Checked are both true, so both pickers' dates enter the range.
        Dim dtpFrom As New AdvancedTextBox.StdDatePicker With {.ShowCheckBox = True, .Value = #2026-03-01#, .Checked = True}
        Dim dtpTo As New AdvancedTextBox.StdDatePicker With {.ShowCheckBox = True, .Value = #2026-03-31#, .Checked = True}

        Dim sRange As String = clsReportHeaderFunctions.GenerateDateStringFromTo(dtpFrom, dtpTo, "From", "To", typConnection)

        ' The dates are formatted by CStr in the current culture, and the labels and dates are
        ' joined with single spaces.
        Assert.Equal("From " & CStr(#2026-03-01#) & " To " & CStr(#2026-03-31#), sRange)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
