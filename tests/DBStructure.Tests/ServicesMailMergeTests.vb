''' <summary>
''' The services' jobs on the stand-in database: mails prepared from their debtor templates, merged with
''' the document's stored statement.
''' </summary>
Public Class ServicesMailMergeTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>
    ''' A connection whose e-mail templates are kept on an application server in memory, with an open period for this
    ''' month; returns the period.
    ''' </summary>
    Private Shared Function ConnectWithTemplateServer(ByRef typConnection As clsConnectionVars) As cls_FMS_GL_Calendar
        ' The template directory configured below and the server interface swapped in after it are
        ' what AddMailTemplate relies on when it stores each RTF body.
        typConnection = TestDatabase.Connect()
        Dim lTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
        ' AddMailTemplate builds each body's path from this directory, a backslash, the template
        ' ID and ".rtf".
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lTypeID, .DirectoryPath = "/srv/templates"}, typConnection))
        ' From here on, SaveFile calls on the handler's server interface go to FileServerStandIn.
        typConnection.chlHandler.ServerInterface = New FileServerStandIn
        ' The open status is found by its NumField1 matching eGL_Period_Status.OPEN, not by code.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", eGL_Period_Status.OPEN, ManageParameters.ReturnTypes.NumField1)
        Dim dteStart As Date = New Date(Now.Year, Now.Month, 1)
        ' The period runs from the first of the current month to one second before the next month
        ' begins. GLPeriod is "yyyyMM", so month 3 gives a value ending in "03". The short name
        ' "Now" and the name "This month" are the texts the first test expects in the subject and
        ' body.
        Dim typPeriod As New cls_FMS_GL_Calendar With {.YearID = 1, .GLPeriod = dteStart.ToString("yyyyMM"), .PeriodStartDate = dteStart, .PeriodEndDate = dteStart.AddMonths(1).AddSeconds(-1),
                                                       .PeriodName = "This month", .PeriodShortName = "Now", .PeriodStatusID = lOpenID}
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(typPeriod, typConnection))
        Return typPeriod
    End Function

    ''' <summary>The mailing type with the name of its stored statement, and its active template whose RTF body is on the server.</summary>
    Private Shared Function AddMailTemplate(typConnection As clsConnectionVars, eType As EnumEmailAndExportType, sStatementName As String, sStatement As String,
                                            sSubject As String, sFilename As String, sRtf As String) As cls_EmailDocumentTemplate
        ' The statement's name is passed once and used for both Name and Title through the
        ' repeated @p0.
        Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES (@p0, @p1, @p0)", sStatementName, sStatement)
        ' The mailing type's Param row, found by its NumField1, has its Value pointed at the
        ' statement's name, linking the type to its stored query.
        Add(typConnection, "UPDATE [Param] SET [Value] = @p0 WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @p1", sStatementName, CInt(eType))
        ' The template is attached to the mailing type by the Param row's ID, not by the enum
        ' value.
        Dim lTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", eType, ManageParameters.ReturnTypes.NumField1)
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = sSubject, .TemplateForID = lTypeID, .Sender = "accounts@example.test",
                                                               .Subject = sSubject, .Active = 1, .Filename = sFilename, .DefaultPath = ""}
        ' The insert gives the template its ID, so the body file can be stored only after it.
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        ' The body is saved as ASCII bytes under the configured directory and named by the
        ' template's ID, which is where a merge of this template reads it.
        typConnection.chlHandler.ServerInterface.SaveFile(New SystemPublicInterface.cls_FileStructure With {.Filename = "/srv/templates\" & typTemplate.ID & ".rtf", .FileContent = System.Text.Encoding.ASCII.GetBytes(sRtf)})
        Return typTemplate
    End Function

    <Fact>
    Public Sub ADebtorsStatementIsMailedWithItsTemplateMergedFromTheStatementsStoredQuery()
        Dim typConnection As clsConnectionVars = Nothing
        Dim typPeriod As cls_FMS_GL_Calendar = ConnectWithTemplateServer(typConnection)
        ' The statement selects the name and a literal '%Current%' column. The asserts show
        ' %Current% becoming the period's GLPeriod, %StatementMonth% in the body becoming the
        ' period name, and <<STATEMENTMONTH>> in the subject and file name becoming the short name
        ' "Now".
        AddMailTemplate(typConnection, EnumEmailAndExportType.DebtorStatement, "EMAIL_DEBTOR_STATEMENT",
                        "SELECT [Debtor].[DebtorName] AS [DebtorName], '%Current%' AS [Period] FROM [Debtor]",
                        "Statement <<STATEMENTMONTH>> for <<CUSTOMERNO>>", "<<CUSTOMERNO>>_<<STATEMENTMONTH>>",
                        "{\rtf1\ansi Dear {\field{\*\fldinst MERGEFIELD DebtorName}{\fldrslt x}}, your statement for {\field{\*\fldinst MERGEFIELD Period}{\fldrslt y}} (%StatementMonth%) is attached.}")
        ' Another debtor is added first and the statement has no WHERE clause, so reading the
        ' query's first row would put that debtor's name in the body; the assertion requires
        ' D007's name.
        Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D008', 'Other Stores')")
        Dim lDebtorID As Long = Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')")
        ' An address of type 0 marked default on the debtor is what the assertions expect as the
        ' mail's receiver.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lDebtorID, .ReferenceType = ReferenceType.DEBTOR, .EmailAddress = "accounts@acme.test", .IsDefault = 1}, typConnection)))

        ' The debtor's ID, number and name are passed together with the period; the number is the
        ' one the subject and file name show.
        Dim typOptions As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorStatementPrintingOption(lDebtorID, "D007", "Acme Stores", typPeriod, typConnection)

        Assert.Equal("Statement Now for D007", typOptions.Email.Subject)
        Assert.Equal("accounts@acme.test", typOptions.Email.Receiver)
        ' Contains is used because the body holds more than the merged sentence.
        Assert.Contains("Dear Acme Stores, your statement for " & typPeriod.GLPeriod & " (This month) is attached.", typOptions.Email.Body)
        Assert.Equal("D007_" & typPeriod.GLPeriod, typOptions.ExportOptions.Filename)
        ' An empty message history means the merge reported no errors along the way.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADebtorsCreditNoteIsMailedWithItsTemplateMergedUnderTheSitesCaptions()
        Dim typConnection As clsConnectionVars = Nothing
        ConnectWithTemplateServer(typConnection)
        ' The stored query names its column by a placeholder; the grid info lines list it and the site's field match gives its caption.
        AddMailTemplate(typConnection, EnumEmailAndExportType.CreditNotes, "EMAIL_CREDIT_NOTE",
                        "SELECT [Debtor].[DebtorName] AS [%CustomerName%], [fms_invoiceheader].[InvoiceNo] AS [CreditNoteNo] FROM [FMS_InvoiceHeader] INNER JOIN [Debtor] ON [Debtor].[ID] = [fms_invoiceheader].[CustID]",
                        "Credit note <<CREDITNOTENO>> for <<CUSTOMERNO>>", "CN_<<CREDITNOTENO>>",
                        "{\rtf1\ansi Dear {\field{\*\fldinst MERGEFIELD Customer}{\fldrslt x}}, credit note {\field{\*\fldinst MERGEFIELD CreditNoteNo}{\fldrslt y}} is attached.}")
        ' The grid info row's DBFieldName has no percent signs, matching the placeholder inside
        ' the statement's column alias.
        Add(typConnection, "INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText]) VALUES ('EMAIL_CREDIT_NOTE', 'CustomerName', 'Customer name')")
        ' This Param maps the column's code to "Customer", the MERGEFIELD name the body uses.
        ' Without it the body's field would find no value.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('EMAIL_FIELD_MATCH_DEBTOR_CREDITNOTES', 'CUSTOMERNAME', 'Customer')")
        Dim lDebtorID As Long = Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')")
        Assert.True(typConnection.dbcConnector.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lDebtorID, .ReferenceType = ReferenceType.DEBTOR, .EmailAddress = "accounts@acme.test", .IsDefault = 1}, typConnection)))
        ' A first credit note for the same debtor is added so the merge must pick the requested
        ' document, not the first row of the joined query.
        Add(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [CustCode], [TotalAmount]) VALUES ('CN-1', @p0, 'D007', -40)", lDebtorID)
        Dim lCreditID As Long = Add(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [CustCode], [TotalAmount]) VALUES ('CN-2', @p0, 'D007', -25)", lDebtorID)

        ' Only the second credit note's ID is passed, so CN-2 in the subject, body and file name
        ' shows the row was chosen by that ID.
        Dim typOptions As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorCreditNotesPrintingOption(lCreditID, typConnection)

        Assert.Equal("Credit note CN-2 for D007", typOptions.Email.Subject)
        Assert.Equal("accounts@acme.test", typOptions.Email.Receiver)
        Assert.Contains("Dear Acme Stores, credit note CN-2 is attached.", typOptions.Email.Body)
        ' The file name template "CN_<<CREDITNOTENO>>" becomes "CN_CN-2"; the same placeholder
        ' fills both the subject and the file name.
        Assert.Equal("CN_CN-2", typOptions.ExportOptions.Filename)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAuditEntryIsWrittenInTheBatchOfTheChangeItRecords()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' Within a record's insert, the reference and description are SQL expressions of that batch: here the new record's ID.
        Assert.True(db.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D009', 'Nine Stores') " & vbNewLine &
                               clsAuditLog.GetSQLAuditLog_WithinSourceInsert(EnumAuditLog_SourceName.Debtor, EnumAuditLog_Action.Entry, "CAST(@@IDENTITY AS NVARCHAR(20))", "'Debtor added'", typConnection)),
                    db.GetErrorException()?.Message)
        ' The new ID is read back by the debtor number, because the batch above returns no
        ' identity of its own.
        Dim lDebtorID As Long = CLng(db.GetDataTable("SELECT [ID] FROM [Debtor] WHERE [DebtorNo] = 'D009'").Rows(0)(0))
        ' A change's entry takes its reference and description as they are.
        Assert.True(db.ExecSQL("UPDATE [Debtor] SET [DebtorName] = 'Nine''s Stores' WHERE [ID] = " & lDebtorID & vbNewLine &
                               clsAuditLog.GetSQLAuditLog(EnumAuditLog_SourceName.Debtor, EnumAuditLog_Action.Edit, "D009", "Name is now Nine's Stores", typConnection)),
                    db.GetErrorException()?.Message)

        ' Entry and Edit are different actions, and each was logged once, so each filter finds
        ' exactly the row it checks.
        Dim typAdded As cls_AuditLog = clsAuditLog.GetAuditLog(" WHERE [ActionEnum] = " & CInt(EnumAuditLog_Action.Entry), typConnection)
        ' The reference code equals the debtor's ID as text: @@IDENTITY was evaluated inside the
        ' same batch, after the insert. The PC name is this machine's.
        Assert.Equal({CStr(lDebtorID), "Debtor added", Environment.MachineName}, {typAdded.ReferenceCode, typAdded.Description, typAdded.SourcePCName})
        Dim typEdited As cls_AuditLog = clsAuditLog.GetAuditLog(" WHERE [ActionEnum] = " & CInt(EnumAuditLog_Action.Edit), typConnection)
        ' Here both values are plain text, and the description's apostrophe must reach the stored
        ' row unchanged.
        Assert.Equal({"D009", "Name is now Nine's Stores"}, {typEdited.ReferenceCode, typEdited.Description})
        ' Both entries carry the connected user's ID.
        Assert.Equal({typConnection.chlHandler.UserID, typConnection.chlHandler.UserID}, {typAdded.UserID, typEdited.UserID})
        Assert.Equal(EnumAuditLog_SourceName.Debtor, typEdited.SourceEnum)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AGenericDocumentsMailIsSentFromItsSendersAddressOfTheTemplatesSenderType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' The queue folder is returned for use as the template location and for the queued output
        ' checked later.
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.CustomerOrder, EnumEmailLogDetailRunType.CustomerOrder)
        ' Both reference types are added as CRM_REFERENCE_TYPE parameters; their IDs link the
        ' mailing type to the kinds of records its parties are.
        Dim lDebtorTypeID As Long = EmailJobsTests.AddEnumParam(typConnection, "CRM_REFERENCE_TYPE", "DEBTOR", ReferenceType.DEBTOR)
        Dim lWarehouseTypeID As Long = EmailJobsTests.AddEnumParam(typConnection, "CRM_REFERENCE_TYPE", "WAREHOUSE", ReferenceType.WAREHOUSE)
        ' One statement names the order's receiver and its sender, the warehouse it leaves from.
        Dim lStatementID As Long = Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('CUSTOMER_ORDER_PARTIES', 'SELECT [CustomerID] AS [ReceiverID], [WarehouseID] AS [SenderID] FROM [CustomerOrder] WHERE [ID] = %DocumentID%', 'Customer order parties')")
        ' @p0 selects the customer order mailing type. The warehouse type is stored in NumField2
        ' and the debtor type in NumField3, matching the statement's SenderID and ReceiverID
        ' columns. The parties statement's ID goes in NumField4, and FlagField1 is set to 1.
        Add(typConnection, "UPDATE [Param] SET [NumField2] = @p1, [NumField3] = @p2, [NumField4] = @p3, [FlagField1] = 1 WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @p0",
            CInt(EnumEmailAndExportType.CustomerOrder), lWarehouseTypeID, lDebtorTypeID, lStatementID)
        Dim lMailTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.CustomerOrder, ManageParameters.ReturnTypes.NumField1)
        ' The despatch e-mail type is given to the template as its sender type; the warehouse's
        ' address of this type must win over its default.
        Dim lDespatchTypeID As Long = TestDatabase.AddParam(typConnection, "EMAIL_TYPE", "DESPATCH", 0)
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "Despatch", .TemplateForID = lMailTypeID, .Sender = "office@example.test", .SenderEmailTypeID = lDespatchTypeID,
                                                               .Subject = "Order <<ORDERNO>> despatched", .Active = 1, .Filename = "Docket_<<ORDERNO>>", .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        ' The body for this job is a file named by the template ID with ".RTF" in the queue
        ' folder, not on the template server used above.
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".RTF"), "{\rtf1\ansi Your order is on its way.}")
        ' The debtor's address is the one the queued mail must go to.
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "orders@acme.test")
        ' The warehouse has a default address and one of the despatch type: the template's type wins.
        For Each typEmail In {New cls_Email With {.EmailTypeID = 0, .EmailAddress = "north@example.test", .IsDefault = 1},
                              New cls_Email With {.EmailTypeID = lDespatchTypeID, .EmailAddress = "despatch.north@example.test"}}
            ' Warehouse 4 is the one the order below leaves from; both addresses must belong to it
            ' for the sender lookup to find them.
            typEmail.ReferenceID = 4
            typEmail.ReferenceType = ReferenceType.WAREHOUSE
            Assert.True(db.ExecSQL(clsEmail.GetSQL_SaveEmail(typEmail, typConnection)))
        Next
        ' The order's customer and warehouse are the columns the parties statement reads through
        ' %DocumentID%.
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [CustomerOrder] ([OrderNo], [CustomerID], [WarehouseID], [Reference]) VALUES ('CO-8', @p0, 4, 'PO 56')", lDebtorID)

        ' The customer reference is passed together with the order's ID.
        Assert.True(New clsEmailLog.CustomerOrder(typConnection).EmailCustomerOrder(lOrderID, "PO 56"))

        ' The file name template "Docket_<<ORDERNO>>" is expected to come out with a ".pdf"
        ' ending.
        EmailJobsTests.AssertQueued(typConnection, sFolder, "Order CO-8 despatched", "Docket_CO-8.pdf", "orders@acme.test")
        ' The sender is the warehouse's despatch-type address, not the template's own sender or
        ' the warehouse's default address.
        Assert.Equal("despatch.north@example.test", db.GetDataTable("SELECT [Sender] FROM [EmailLogLines]").Rows(0)(0).ToString)
    End Sub

    <Fact>
    Public Sub AnInvoiceTemplateOffersItsStatementsFieldsUnderTheSitesCaptionsWithoutTheCompanyColumns()
        ' No template server is needed here, because only the statement's columns are read.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Each stripped column stands on its own line of the stored statement.
        Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('EMAIL_INVOICE_FIELDS', @p0, 'Invoice fields')",
            "SELECT [FMS_InvoiceHeader].[InvoiceNo] AS [%InvoiceNo%], '%Current%' AS [Period]" & vbCrLf &
            ", [Companyinfo].TradingName AS [Trading]" & vbCrLf &
            "FROM [FMS_InvoiceHeader] LEFT JOIN [CompanyInfo] ON 1 = 1")
        ' The grid info gives the column the caption "Invoice no", but the lower-case key passed
        ' to GetDebtorFields below overrides it.
        Add(typConnection, "INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText]) VALUES ('EMAIL_INVOICE_FIELDS', 'InvoiceNo', 'Invoice no')")
        ' An invoice row exists, yet the view below is expected to be empty, so it carries the
        ' fields without data.
        Add(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo]) VALUES ('INV-1')")

        ' The hashtable's key is lower case while the alias placeholder is not, so the lookup must
        ' ignore case.
        Dim dtvFields As DataView = clsEmailDocumentTemplate.GetDebtorFields("EMAIL_INVOICE_FIELDS", New Hashtable From {{"invoiceno", "Invoice number"}}, typConnection)

        ' Of the statement's three columns, only the invoice number under the caption "Invoice
        ' number" and "Period" remain; "Trading", on its own line after the CompanyInfo join, is
        ' dropped.
        Assert.Equal({"Invoice number", "Period"}, dtvFields.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        Assert.Equal(0, dtvFields.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADocumentTemplatesDataIsReadFromItsNamedStatementWithTheScreensValues()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The SQL literal's doubled quotes store the pattern '%prefix%%'. Once the screen value AC
        ' replaces %prefix%, the pattern becomes LIKE 'AC%'.
        Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('LETTER_DEBTORS', 'SELECT [DebtorNo], [DebtorName] FROM [Debtor] WHERE [DebtorNo] LIKE ''%prefix%%'' ORDER BY [DebtorNo]', 'Letter debtors')")
        ' Each code is used as both the debtor number and the name. Two codes start with AC and
        ' one does not.
        For Each sCode In {"ACME", "ACORN", "BOLT"}
            Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES (@p0, @p0)", sCode)
        Next

        ' The screen's values replace their names in the statement, whatever their case.
        Dim dtvData As DataView = clsDocumentTemplate.GetGridConfigDataViewForDocumentTemplate("LETTER_DEBTORS", typConnection, New Hashtable From {{"%Prefix%", "AC"}})
        ' Only ACME and ACORN match the prefix, and the statement's ORDER BY fixes their order.
        Assert.Equal({"ACME", "ACORN"}, dtvData.Cast(Of DataRowView).Select(Function(r) r("DebtorNo").ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A statement that isn't stored is reported by its name.
        Assert.Null(clsDocumentTemplate.GetGridConfigDataViewForDocumentTemplate("LETTER_NONE", typConnection))
        ' The missing name is given inside brackets in the reported message, and Nothing is
        ' returned.
        Assert.Contains("[LETTER_NONE] cannot be found", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheLatestThreeDocumentTemplatesAreListed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The templates are inserted in order, so their IDs rise from T1 to T4.
        For Each sCode In {"T1", "T2", "T3", "T4"}
            Assert.True(clsDocumentTemplate.InsertDocumentTemplate(New cls_DocumentTemplate With {.Template_Code = sCode, .Template_Name = "Letter " & sCode}, typConnection))
        Next

        ' The caller's ORDER BY clause decides which three rows count as the latest.
        Dim tblTop As DataTable = typConnection.dbcConnector.GetDataTable(clsDocumentTemplate.GetTop3SQL_DocumentTemplate(typConnection, " ORDER BY [ID] DESC"))

        ' Sorting by ID descending and keeping three drops T1, the oldest.
        Assert.Equal({"T4", "T3", "T2"}, tblTop.Rows.Cast(Of DataRow).Select(Function(r) r("Template_Code").ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AStockOrdersMailIsSentWithTheOrderPrintedToPdfAsItsAttachment()
        ' This connection comes from ServicesTests without geocoding, as the stock order insert
        ' needs.
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim db = typConnection.dbcConnector
        ' The handler is given the connection's multilingual processor, as the printed order's
        ' layout expects.
        typConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
        ' The queue folder also holds the output folder created below and is deleted at the end.
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.StockOrder, EnumEmailLogDetailRunType.StockOrder)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.StockOrder, "MAILMERGE_STOCK_ORDER", "Your order <<CUSTOMERREFERENCE>> has arrived", "SO_Receipt")
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "stores@acme.test")
        ' The principal links the order to the debtor whose address receives the mail.
        Dim lPrincipalID As Long = Add(typConnection, "INSERT INTO [WMS_Principal] ([CustomerID]) VALUES (@p0)", lDebtorID)
        ' The order, saved as the program saves it (its print format is the one db/schema.sql ships).
        Assert.True(clsCompanyInfo.SaveCompanyInfo(New cls_CompanyInfo With {.Name = "Acme Logistics Pty Ltd", .PostalAddress = New cls_Address With {.Address = "PO Box 7", .Suburb = "Parramatta", .Postcode = "2150"}}, typConnection))
        ' The order has no lines, so it is saved and printed empty.
        Dim typOrder As New cls_StockOrder With {.WarehouseID = 2, .PrincipalID = lPrincipalID, .CustomerReference = "REF-77", .OrderDate = Today, .StockOrderLines = {}}
        ' As the first stock order in the database, it is numbered SO0001.
        Assert.Equal("SO0001", clsStockOrder.InsertStockOrder(typOrder, typConnection))
        ' Queuing the mail and creating the outstanding e-mails are separate steps; the log line
        ' read below exists only after both.
        Assert.True(New clsEmailLog.StockOrder(typConnection).EmailStockOrder(typOrder.ID))
        Dim objLog As New clsEmailLog(typConnection)
        Assert.True(objLog.CreateOutstandingEmail())

        ' As the mail is sent, its attachment is the order printed to PDF under the line's file name.
        Dim typLine As cls_EmailLogLines = clsEmailLogLines.GetEmailLogLines(CLng(db.GetDataTable("SELECT [ID] FROM [EmailLogLines]").Rows(0)(0)), typConnection)
        ' The trailing separator is needed because the PDF path below is built by joining this
        ' text and the file name.
        Dim sOutput As String = Path.Combine(sFolder, "out") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sOutput)
        ' The attachment is named after the mailing's file name "SO_Receipt" with ".pdf" added.
        Dim lstAttachments As List(Of System.Net.Mail.Attachment) = objLog.GetEmailAttachment(sOutput, typLine)
        Assert.Equal({"SO_Receipt.pdf"}, lstAttachments.Select(Function(a) a.Name).ToArray)
        ' Disposing the attachments releases their files before the PDF is read and the folder
        ' deleted.
        lstAttachments.ForEach(Sub(a) a.Dispose())
        ' The file begins with the PDF header, so the order was printed to a PDF and not copied as
        ' text.
        Assert.StartsWith("%PDF", File.ReadAllText(sOutput & "SO_Receipt.pdf"))
        ' The PDF has a single page, and HasInk checks for printed content in a given area of it.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sOutput & "SO_Receipt.pdf").Single(), 150, 9, 50, 5))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The queue folder and everything in it are removed so later tests start without these
        ' files.
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub AManifestInTransitAlertsEachOfItsDeliveryConsignmentsOnce()
        ' This connection comes from TransportTests without geocoding, as the consignment insert
        ' needs.
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Consignment_InTransit_Alert, EnumEmailLogDetailRunType.Consignment_InTransit_Alert)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Consignment_InTransit_Alert, "MAILMERGE_CONSIGNMENT_ALERT", "<<CONSIGNMENTNO>> is on its way", "CN_<<CONSIGNMENTNO>>")
        Dim lGroupID As Long = EmailJobsTests.AddEnumParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "TRANSPORT", 0)
        ' The in-transit alert preference of the TRANSPORT group is set to Yes, which the alert
        ' needs in order to queue any mail.
        Add(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@p0, 'CONSIGNMENT_IN_TRANSIT_ALERT', @p1)", lGroupID, clsYesNoVar.Yes(typConnection))
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test")
        Dim lstConsignmentIDs As New List(Of Long)
        ' Each receiver gets its own default address, so the queued receiver shows which
        ' consignment was alerted.
        For Each sReceiver In {"goods-in@receiver.test", "yard@other.test"}
            Dim lReceiverID As Long = Add(typConnection, "INSERT INTO [SenderReceiver] ([Code], [Name]) VALUES (@p0, @p0)", sReceiver)
            Assert.True(db.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lReceiverID, .ReferenceType = ReferenceType.SENDERRECEIVER, .EmailAddress = sReceiver, .IsDefault = 1}, typConnection)))
            ' The debtor's ID links each consignment to the account whose mailing is prepared
            ' above.
            Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .DebtorID = lDebtorID, .ReceiverID = lReceiverID, .SenderName = "Acme Pty Ltd", .ReceiverName = sReceiver}
            typConsignment.SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
            typConsignment.ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"}
            typConsignment.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 4, .Weight = 120.5D}}
            ' The insert numbers the consignment and sets the ID kept in the list; the first
            ' becomes CN000001.
            Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
            lstConsignmentIDs.Add(typConsignment.ID)
        Next
        ' The first consignment is delivered by the manifest in two lines; the second is only picked up by it.
        Dim sAddLine As String = "INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [ManifestType]) VALUES (7, @p0, @p1)"
        ' The first consignment is listed twice as a delivery on manifest 7, so it must still
        ' yield a single alert.
        Add(typConnection, sAddLine, lstConsignmentIDs(0), CInt(e_ManifestType.Delivery))
        Add(typConnection, sAddLine, lstConsignmentIDs(0), CInt(e_ManifestType.Delivery))
        ' The second consignment is only a pickup on the manifest, so it must yield no alert.
        Add(typConnection, sAddLine, lstConsignmentIDs(1), CInt(e_ManifestType.Pickup))

        ' The alert object is disposed by the Using block once its work is done.
        Using objAlert As New clsEmailLog.ConsignmentInTransitAlert(typConnection)
            Assert.True(objAlert.EmailManifestConsignmentsInTransitAlert(7))
        End Using

        ' The subject, file name and receiver are all the first consignment's, the only delivery
        ' on the manifest.
        EmailJobsTests.AssertQueued(typConnection, sFolder, "CN000001 is on its way", "CN_CN000001", "goods-in@receiver.test")
    End Sub

End Class
