''' <summary>
''' The services' jobs on the stand-in database: records edited and saved again (data transfer jobs, shift notes,
''' document and e-mail templates), a mail run sent again, a purchase forecast queued by e-mail, and an address found by
''' its fields.
''' </summary>
Public Class ServicesTemplatesAndMailRunsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        ' The failure message is the connector's last error. The null-conditional ?. makes it
        ' Nothing when no exception was recorded.
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub DataTransferJobIsEditedAndItsStepsReplaced()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The job starts with two local steps, sequence 1 and 2: create the output folder, then
        ' copy the CSV files into it.
        Dim typJob As New cls_DT_Job With {.Code = "NIGHTLY", .Description = "Nightly orders", .Active = DBConnector.YesNoType.Yes}
        typJob.Actions.Add(New cls_DT_Action With {.Action = EnumActionType.Folder_Create, .TransferType = EnumTransferType.Local_PC, .SequenceNo = 1, .TargetDirectory = "/data/out"})
        typJob.Actions.Add(New cls_DT_Action With {.Action = EnumActionType.File_Copy, .TransferType = EnumTransferType.Local_PC, .SequenceNo = 2, .SourceDirectory = "/data/in", .SourceFile = "*.csv", .TargetDirectory = "/data/out"})
        Assert.True(clsDT_Job.InsertDT_Job(typConnection, typJob))
        ' This GetDT_Job overload takes the text of a WHERE clause, starting with a space, rather
        ' than an ID.
        Dim typRead As cls_DT_Job = clsDT_Job.GetDT_Job(typConnection, " WHERE [Code] = 'NIGHTLY'")

        ' The job is renamed, loses its first step and gains a new last one.
        typRead.Description = "Nightly orders, zipped"
        ' Drops the Folder_Create step, the one with sequence 1.
        typRead.Actions.RemoveAt(0)
        ' The new step takes sequence 3, after the remaining copy step.
        typRead.Actions.Add(New cls_DT_Action With {.Action = EnumActionType.File_Zip, .TransferType = EnumTransferType.Local_PC, .SequenceNo = 3, .SourceDirectory = "/data/out", .SourceFile = "*.csv", .TargetDirectory = "/data/zip", .TargetFile = "orders.zip"})
        Assert.True(clsDT_Job.UpdateDT_Job(typConnection, typRead))

        ' The ID is numeric, so it is joined into the WHERE clause without quotes.
        Dim typAfter As cls_DT_Job = clsDT_Job.GetDT_Job(typConnection, " WHERE [ID] = " & typRead.ID)
        Assert.Equal("Nightly orders, zipped", typAfter.Description)
        ' The copy step comes before the zip step, the order of their sequence numbers 2 and 3.
        Assert.Equal({EnumActionType.File_Copy, EnumActionType.File_Zip}, typAfter.Actions.Select(Function(a) a.Action).ToArray)
        Assert.Equal("orders.zip", typAfter.Actions(1).TargetFile)
        ' Two DT_Action rows, not three: the update deleted the dropped step's row and wrote the
        ' new one, rather than only adding.
        Assert.Equal(2L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [DT_Action]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ShiftNoteIsEditedAndDescribedByItsDayWorkCentreAndShift()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The codes MIX and DAY of this work centre and shift reappear in the note's description
        ' below.
        Dim lWorkCentreID As Long = Add(typConnection, "INSERT INTO [MFG_WorkCentre] ([Code], [Description]) VALUES ('MIX', 'Mixing')")
        Dim lShiftID As Long = Add(typConnection, "INSERT INTO [Shift] ([Code], [Name]) VALUES ('DAY', 'Day shift')")
        ' VB date literals put the month first, and the description below writes the same day with
        ' the day first.
        Assert.True(clsNotes.InsertFML_Notes(New cls_FML_Notes With {.ShiftStartDate = #3/2/2027 6:00:00 AM#, .WorkCentreID = lWorkCentreID, .ShiftID = lShiftID,
                                                                     .Notes = "Short one operator", .NoteType = eNoteType.ShiftNotes}, typConnection))
        ' Identity is read straight after the insert, before any other statement runs, to fetch
        ' the new note by its ID.
        Dim typNote As cls_FML_Notes = clsNotes.GetFML_Notes(typConnection.dbcConnector.Identity, typConnection)

        typNote.Notes = "Short one operator until 10am"
        Assert.True(clsNotes.UpdateFML_Notes(typNote, typConnection))

        ' Read back by ID, so the edited text and the note type come from the stored row and not
        ' from the object in memory.
        Dim typRead As cls_FML_Notes = clsNotes.GetFML_Notes(typNote.ID, typConnection)
        Assert.Equal("Short one operator until 10am", typRead.Notes)
        Assert.Equal(eNoteType.ShiftNotes, typRead.NoteType)
        ' The description is the shift's date, day first and with no time, then the work centre's
        ' code, "Shift" and the shift's code. Each part ends with vbNewLine.
        Assert.Equal("2/03/2027" & vbNewLine & "MIX Shift DAY" & vbNewLine, typRead.GetAddedDescription(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DocumentTemplateIsEditedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsDocumentTemplate.InsertDocumentTemplate(New cls_DocumentTemplate With {.Template_Code = "OVERDUE", .Template_Name = "Overdue reminder",
                                                                                             .Subject = "Your account is overdue", .Sender = "accounts@example.com"}, typConnection))
        ' The template is fetched here by a WHERE clause and, after the update, by its ID. Both
        ' overloads must reach the same row.
        Dim typTemplate As cls_DocumentTemplate = clsDocumentTemplate.GetDocumentTemplate(" WHERE [Template_Code] = 'OVERDUE'", typConnection)

        typTemplate.Subject = "Second notice: your account is overdue"
        ' Active was left unset on insert, so setting it to No checks that an update saves the
        ' flag.
        typTemplate.Active = DBConnector.YesNoType.No
        Assert.True(clsDocumentTemplate.UpdateDocumentTemplate(typTemplate, typConnection))

        Dim typRead As cls_DocumentTemplate = clsDocumentTemplate.GetDocumentTemplate(typTemplate.ID, typConnection)
        Assert.Equal("Second notice: your account is overdue", typRead.Subject)
        ' The name was not edited, so it must come back as inserted, which shows the update kept
        ' the fields it did not change.
        Assert.Equal("Overdue reminder", typRead.Template_Name)
        Assert.Equal(DBConnector.YesNoType.No, typRead.Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A connection whose files go to an application server kept in memory, with the folder of one directory type.</summary>
    Private Shared Function ConnectWithFileServer(sDirectoryTypeCode As String) As clsConnectionVars
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The DIRECTORY_TYPE parameter is looked up by its Code, for example EMAIL_TEMPLATE, to
        ' get the ID the folder is saved under.
        Dim lTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, sDirectoryTypeCode).ID
        ' The folder is /srv/documents/ followed by the lowercased code, so ISSUE_DOCUMENT gives
        ' /srv/documents/issue_document.
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lTypeID, .DirectoryPath = "/srv/documents/" & sDirectoryTypeCode.ToLower}, typConnection))
        ' Once set on the handler, this interface takes the file calls that would otherwise go to
        ' an application server, and keeps the files in memory.
        typConnection.chlHandler.ServerInterface = New FileServerStandIn
        Return typConnection
    End Function

    <Fact>
    Public Sub ADocumentTemplatesBodyIsKeptOnTheServerAndLoadedBack()
        Dim typConnection As clsConnectionVars = ConnectWithFileServer("DOCUMENT_TEMPLATE")
        ' ASCII bytes of an RTF body with a merge field. The field is stored as it is, not merged.
        Dim bytBody() As Byte = System.Text.Encoding.ASCII.GetBytes("{\rtf1\ansi Dear <<DEBTORNAME>>, your account is overdue.}")

        Assert.True(clsDocumentTemplate.SaveRTFToServer_ioStream(New MemoryStream(bytBody), "OVERDUE.rtf", eDirectoryType.DocumentTemplate, typConnection))

        ' The loaded stream must match the saved bytes exactly, byte for byte.
        Assert.Equal(bytBody, clsDocumentTemplate.LoadRTF("OVERDUE.rtf", typConnection, False).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnEmailTemplatesBodyIsKeptOnTheServerAndLoadedBack()
        Dim typConnection As clsConnectionVars = ConnectWithFileServer("EMAIL_TEMPLATE")
        Dim bytBody() As Byte = System.Text.Encoding.ASCII.GetBytes("{\rtf1\ansi Please find invoice <<INVOICENO>> attached.}")

        Assert.True(clsEmailDocumentTemplate.SaveRTFHtmlToServer_ioStream(New MemoryStream(bytBody), "12.RTF", "", typConnection))

        ' Loaded by the same file name it was saved under, with no folder given, so the email
        ' template directory type set up above is what locates it.
        Assert.Equal(bytBody, clsEmailDocumentTemplate.LoadRTF("12.RTF", typConnection).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASupportNotesDocumentIsStoredOnTheServerAndCopiedBackToDisk()
        Dim typConnection As clsConnectionVars = ConnectWithFileServer("ISSUE_DOCUMENT")
        ' The support location that lists a note's documents is the issue documents' folder.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('SUPPORT_LOCATION', 'DocumentSupportNotePathway', 'Support note documents', @p0)",
            clsDirectoryConfig.GetDirectoryPath(eDirectoryType.IssueDocument, typConnection))
        ' Ends with a separator because the local file paths below are built by concatenation.
        Dim sLocal As String = Path.Combine(Path.GetTempPath(), "ServicesTemplatesAndMailRunsTests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sLocal)
        File.WriteAllText(sLocal & "notes.rtf", "{\rtf1\ansi Call back on Monday.}")

        ' The local notes.rtf is stored on the server under the new name SN-4_notes.rtf.
        Assert.True(clsDocument_Support_Note.SaveRTFToServer("notes.rtf", sLocal, "SN-4_notes.rtf", typConnection))

        Assert.Equal("{\rtf1\ansi Call back on Monday.}", System.Text.Encoding.ASCII.GetString(clsDocument_Support_Note.LoadDocumentListRTF("SN-4_notes.rtf", typConnection).ToArray))
        ' The copy to disk finds its server folder through the DocumentSupportNotePathway code of
        ' the Param row added above, and writes to copy.rtf beside the source.
        Assert.True(clsDocument_Support_Note.SaveRTFToLocalDisk("SN-4_notes.rtf", sLocal & "copy.rtf", "DocumentSupportNotePathway", typConnection))
        Assert.Equal("{\rtf1\ansi Call back on Monday.}", File.ReadAllText(sLocal & "copy.rtf"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sLocal, True)
    End Sub

    <Fact>
    Public Sub APrintLayoutsNameIsTakenOnlyByAnotherLayout()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both layouts share a minimal report, so only their names matter to the checks below.
        Assert.True(clsPrintingFormat.InsertPrintingFormat(New cls_PrintingFormat With {.Name = "PickSlip", .LastUpdated = Now, .Report = "<REPORT></REPORT>"}, typConnection))
        Assert.True(clsPrintingFormat.InsertPrintingFormat(New cls_PrintingFormat With {.Name = "PackSlip", .LastUpdated = Now, .Report = "<REPORT></REPORT>"}, typConnection))
        Dim lPickSlipID As Long = clsPrintingFormat.GetPrintingFormat(" WHERE [Name] = 'PickSlip'", typConnection).ID

        ' Leaving out PickSlip's own ID, its name is free, while PackSlip's name is still taken by
        ' the other layout. With no ID given, any layout with the name counts, and Label, which no
        ' layout has, is not found.
        Assert.False(clsPrintingFormat.IsExist_PrintingFormat("PickSlip", typConnection, lPickSlipID))
        Assert.True(clsPrintingFormat.IsExist_PrintingFormat("PackSlip", typConnection, lPickSlipID))
        Assert.True(clsPrintingFormat.IsExist_PrintingFormat("PickSlip", typConnection))
        Assert.False(clsPrintingFormat.IsExist_PrintingFormat("Label", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EmailTemplateIsEditedAndFoundForItsDocumentType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The invoice mailing type's ID is found by its enum value in NumField1.
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lAccountsID As Long = EmailJobsTests.AddEnumParam(typConnection, "EMAIL_TYPE", "ACCOUNTS", 0)
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "Invoice mail", .TemplateForID = lInvoiceTypeID, .Sender = "accounts@example.com",
                                                               .Subject = "Invoice <<INVOICENO>>", .Active = 1, .Filename = "Invoice <<INVOICENO>>", .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        ' A second template, tied to no mailing type, owns the name "Statement mail" for the name
        ' checks below.
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(New cls_EmailDocumentTemplate With {.TemplateName = "Statement mail", .TemplateForID = 0, .Sender = "", .Subject = "", .Active = 1, .Filename = "", .DefaultPath = ""}, typConnection))

        ' The template is renamed and sent to the debtor's accounts address from now on.
        Dim typRead As cls_EmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate(typTemplate.ID, typConnection)
        typRead.TemplateName = "Invoice mail to accounts"
        ' The receiver's email type becomes the ACCOUNTS parameter added above.
        typRead.ReceiverEmailTypeID = lAccountsID
        Assert.True(clsEmailDocumentTemplate.UpdateEmailTemplate(typRead, typConnection))

        Assert.Equal("Invoice mail to accounts", clsEmailDocumentTemplate.GetEmailTemplate(typTemplate.ID, typConnection).TemplateName)
        ' Asked for by document type alone, the stored receiver type must be the one set by the
        ' update.
        Assert.Equal(lAccountsID, CLng(clsEmailDocumentTemplate.GetTemplateEmailTypeID(EnumEmailAndExportType.Invoice, typConnection)))
        ' The existence check also has an overload by document type. It is true here because an
        ' invoice template exists.
        Assert.True(clsEmailDocumentTemplate.IsExist_EmailTemplate(EnumEmailAndExportType.Invoice, typConnection))
        ' A name is taken only by another template.
        Assert.False(clsEmailDocumentTemplate.IsExist_EmailTemplate("Invoice mail to accounts", typConnection, typTemplate.ID))
        Assert.True(clsEmailDocumentTemplate.IsExist_EmailTemplate("Statement mail", typConnection, typTemplate.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APurchaseForecastIsMailedToItsSupplier()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The queue is set up for purchase forecast runs and lines. The returned folder is passed
        ' on to the mailing set-up and to AssertQueued.
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.PurchaseForecast, EnumEmailLogDetailRunType.PurchaseForecast)
        ' The forecast mailing uses the MAILMERGE_PURCHASE_ORDER merge, with <<ORDERNO>> in
        ' subject and file name, so PO-12 is expected in both.
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.PurchaseForecast, "MAILMERGE_PURCHASE_ORDER", "Forecast <<ORDERNO>>", "FC_<<ORDERNO>>")
        Dim lCreditorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.CREDITOR, "planning@supplies.test")
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [PurchaseOrder] ([OrderNo], [SupplierID]) VALUES ('PO-12', @p0)", lCreditorID)

        ' A single forecast is queued, given by the order's ID and its number together.
        Assert.True(New clsEmailLog.PurchaseForecast(typConnection).EmailPurchaseForecast(lOrderID, "PO-12"))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "Forecast PO-12", "FC_PO-12.pdf", "planning@supplies.test")
    End Sub

    <Fact>
    Public Sub APurchaseOrdersMailIsSentWithTheOrderPrintedToPdfAsItsAttachment()
        ' ServicesTests.ConnectWithoutGeocoding is used here, unlike the plain
        ' TestDatabase.Connect of the other tests, because company addresses are saved below.
        Dim typConnection As clsConnectionVars = ServicesTests.ConnectWithoutGeocoding()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.PurchaseOrder, EnumEmailLogDetailRunType.PurchaseOrder)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.PurchaseOrder, "MAILMERGE_PURCHASE_ORDER", "Order <<ORDERNO>>", "PO_<<ORDERNO>>")
        Dim lCreditorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.CREDITOR, "sales@supplies.test")
        ' The order, saved as the program saves it (it prints on the shipped PURCHASE_ORDER_PRINT_FORMAT layout).
        Assert.True(clsCompanyInfo.SaveCompanyInfo(New cls_CompanyInfo With {.Name = "Acme Logistics Pty Ltd", .PostalAddress = New cls_Address With {.Address = "PO Box 7", .Suburb = "Parramatta", .Postcode = "2150"},
                                                                          .OperationAddress = New cls_Address With {.Address = "5 Dock Road", .Suburb = "Botany", .Postcode = "2019"}}, typConnection))
        Dim lProductID As Long = Add(typConnection, "INSERT INTO [Product] ([Code], [ShortDescription]) VALUES ('WIDGET', 'Widget')")
        Dim lUOMID As Long = TestDatabase.AddParam(typConnection, "UOM", "CTN", 0)
        ' The product's CTN unit has a conversion quantity of 12, and the order line below is in
        ' that unit.
        Add(typConnection, "INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@p0, @p1, 12)", lProductID, lUOMID)
        Dim lUserID As Long = Add(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')")
        Dim typOrder As New cls_PurchaseOrder With {.SupplierID = lCreditorID, .SupplierName = "Supplies Ltd", .WarehouseID = 1, .OrderDate = #2026-04-01#, .Reference = "Q-1",
                                                    .OrderTypeID = TestDatabase.AddParam(typConnection, "PURCHASE_ORDER_TYPE", "STD", 0), .EnteredByID = lUserID,
                                                    .StatusID = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Entered, typConnection))}
        ' The extended costs agree with quantity times unit cost: 3 × 2.5 = 7.5.
        typOrder.PurchaseOrderLines = {New cls_PurchaseOrderLine With {.ProductID = lProductID, .ProductUOMID = lUOMID, .QtyOrdered = 3, .UnitCost = 2.5, .LineExtendedCost = 7.5, .LocalExtendedCost = 7.5}}
        ' The insert returns a string, which must not be empty.
        Assert.NotEqual("", clsPurchaseOrder.InsertPurchaseOrder(typOrder, False, typConnection))
        ' The security object is built for the same user who entered the order, before the mail is
        ' queued and built.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, lUserID)
        ' The stored order number is used rather than one of the test's own. With one
        ' PurchaseOrder row, the first row holds it.
        Dim sOrderNo As String = db.GetDataTable("SELECT [OrderNo] FROM [PurchaseOrder]").Rows(0)(0).ToString
        ' typOrder.ID is the ID the insert gave the order, so the mail is queued for the saved
        ' order.
        Assert.True(New clsEmailLog.PurchaseOrder(typConnection).EmailPurchaseOrder(typOrder.ID, sOrderNo))
        Dim objLog As New clsEmailLog(typConnection)
        Assert.True(objLog.CreateOutstandingEmail())

        ' As the mail is sent, its attachment is the order printed to PDF under the line's file name.
        Dim typLine As cls_EmailLogLines = clsEmailLogLines.GetEmailLogLines(CLng(db.GetDataTable("SELECT [ID] FROM [EmailLogLines]").Rows(0)(0)), typConnection)
        Dim sOutput As String = Path.Combine(sFolder, "out") & Path.DirectorySeparatorChar
        Dim lstAttachments As List(Of System.Net.Mail.Attachment) = objLog.GetEmailAttachment(sOutput, typLine)
        ' The file name is the template's PO_<<ORDERNO>> filled with the stored order number, plus
        ' .pdf.
        Assert.Equal({"PO_" & sOrderNo & ".pdf"}, lstAttachments.Select(Function(a) a.Name).ToArray)
        lstAttachments.ForEach(Sub(a) a.Dispose())
        ' On the shipped layout, the order's number alone at the top right.
        Assert.True(PrintedPage.HasInk(PrintedPage.PdfPages(sOutput & "PO_" & sOrderNo & ".pdf")(0), 150, 10, 50, 7))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub APurchaseCreditIsMailedToItsSupplierByTheGenericBuilder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.PurchaseCredit, EnumEmailLogDetailRunType.PurchaseCredit)
        ' A CRM_REFERENCE_TYPE parameter for creditors, valued ReferenceType.CREDITOR, is the
        ' receiver kind put in NumField3 below.
        Dim lCreditorTypeID As Long = EmailJobsTests.AddEnumParam(typConnection, "CRM_REFERENCE_TYPE", "CREDITOR", ReferenceType.CREDITOR)
        ' The mailing type's statement names the credit's receiver (NumField4), and its flag sends it through the generic builder.
        Dim lStatementID As Long = Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('PURCHASE_CREDIT_RECEIVER', 'SELECT [SupplierID] AS [ReceiverID] FROM [PurchaseCredit] WHERE [ID] = %DocumentID%', 'Purchase credit receiver')")
        Add(typConnection, "UPDATE [Param] SET [NumField3] = @p1, [NumField4] = @p2, [FlagField1] = 1 WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @p0",
            CInt(EnumEmailAndExportType.PurchaseCredit), lCreditorTypeID, lStatementID)
        Dim lMailTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.PurchaseCredit, ManageParameters.ReturnTypes.NumField1)
        ' The expected subject below, "Credit PC-5 from SUPP", fills <<CREDITNO>> from the credit
        ' and <<SUPPLIERCODE>> with SUPP for the account added next.
        EmailJobsTests.AddTemplate(typConnection, sFolder, lMailTypeID, "Credit <<CREDITNO>> from <<SUPPLIERCODE>>", "Credit_<<CREDITNO>>")
        Dim lCreditorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.CREDITOR, "returns@supplies.test")
        Dim lCreditID As Long = Add(typConnection, "INSERT INTO [PurchaseCredit] ([CreditNo], [SupplierID]) VALUES ('PC-5', @p0)", lCreditorID)

        ' The credit is queued by its ID and credit number.
        Assert.True(New clsEmailLog.PurchaseCredit(typConnection).EmailPurchaseCredit(lCreditID, "PC-5"))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "Credit PC-5 from SUPP", "Credit_PC-5.pdf", "returns@supplies.test")
    End Sub

    <Fact>
    Public Sub ADocumentWhoseTemplateHasNoSenderIsNotBuiltAndItsLineIsMarkedFailed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.PurchaseOrder, EnumEmailLogDetailRunType.PurchaseOrder)
        Dim lMailTypeID As Long = EmailJobsTests.MailingType(typConnection, EnumEmailAndExportType.PurchaseOrder, "MAILMERGE_PURCHASE_ORDER")
        ' The empty Sender is the only field this template lacks. Its mailing type, subject and
        ' file name are set as for a working mailing.
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(New cls_EmailDocumentTemplate With {.TemplateName = "Order", .TemplateForID = lMailTypeID, .Sender = "", .Subject = "Order <<ORDERNO>>", .Active = 1, .Filename = "PO", .DefaultPath = ""}, typConnection))
        Dim lCreditorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.CREDITOR, "sales@supplies.test")
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [PurchaseOrder] ([OrderNo], [SupplierID]) VALUES ('PO-13', @p0)", lCreditorID)
        ' Queuing still succeeds. The empty sender only matters once the mail is built.
        Assert.True(New clsEmailLog.PurchaseOrder(typConnection).EmailPurchaseOrder(lOrderID, "PO-13"))

        ' The run goes on; the line is set aside as failed, with no address, and the handler says why.
        Assert.True(New clsEmailLog(typConnection).CreateOutstandingEmail())
        ' GetValue returns the status ID as text, so the stored StatusID is compared as text too.
        Dim sFailedID As String = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.CreateEmailFailed, typConnection, ManageParameters.ReturnTypes.ID)
        Assert.Equal(sFailedID, db.GetDataTable("SELECT [StatusID] FROM [EmailLogLines]").Rows(0)(0).ToString)
        ' No EmailLogLineAddress rows means no receiver address was written for the failed line.
        Assert.Equal(0L, CLng(db.GetDataTable("SELECT COUNT(*) FROM [EmailLogLineAddress]").Rows(0)(0)))
        ' The handler's history names ValidateEmailTemplate as the check that stopped the line.
        Assert.Contains("ValidateEmailTemplate", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub AMailRunIsSentAgainWithEachOfItsLinesAndAddresses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' Only the queue's settings are needed here, so the folder PrepareQueue returns is deleted
        ' at once.
        Directory.Delete(EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.PurchaseOrder, EnumEmailLogDetailRunType.PurchaseOrder), True)
        Dim lCompleteID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Complete, ManageParameters.ReturnTypes.NumField1)
        Dim lInProgressID As Long = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.InProgress, ManageParameters.ReturnTypes.NumField1)
        ' 41 and 42 are bare reference IDs with no orders inserted for them. Each becomes one log
        ' line under one header.
        Assert.True(New clsEmailLog.PurchaseOrder(typConnection).EmailPurchaseOrder(New List(Of Long) From {41, 42}))
        ' One run was queued, so the only EmailLogHeader row is its header.
        Dim lHeaderID As Long = CLng(db.GetDataTable("SELECT [ID] FROM [EmailLogHeader]").Rows(0)(0))
        Dim objLog As New clsEmailLog(typConnection)
        For Each drLine As DataRow In db.GetDataTable("SELECT [ID], [RefID] FROM [EmailLogLines] ORDER BY [ID]").Rows
            Add(typConnection, "INSERT INTO [EmailLogLineAddress] ([EmailAddress], [EmailLogLineID], [StatusID]) VALUES (@p0, @p1, 0)", "accounts" & drLine("RefID").ToString & "@acme.test", drLine("ID"))
            ' Once both lines are cancelled, the run counts as complete, as checked just below.
            Assert.True(objLog.CancelEmail(CLng(drLine("ID"))))
        Next
        Assert.Equal(lCompleteID, CLng(db.GetDataTable("SELECT [StatusID] FROM [EmailLogHeader]").Rows(0)(0)))

        Assert.True(objLog.ResendEmail_ByLogHeaderID(lHeaderID))

        ' Each line of the run is queued again, pending, for its own address; the run is in progress again.
        Dim sPendingID As String = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)
        ' Only pending lines are joined to their addresses, so the cancelled originals drop out of
        ' this query. sPendingID is numeric text, joined into the SQL unquoted.
        Dim tblResent As DataTable = db.GetDataTable("SELECT L.[RefID], L.[StatusID], L.[HeaderID], A.[EmailAddress] FROM [EmailLogLines] L JOIN [EmailLogLineAddress] A ON A.[EmailLogLineID] = L.[ID] WHERE L.[StatusID] = " & sPendingID & " ORDER BY L.[ID]")
        Assert.Equal({"41 accounts41@acme.test", "42 accounts42@acme.test"}, tblResent.Rows.Cast(Of DataRow).Select(Function(r) r("RefID").ToString & " " & r("EmailAddress").ToString).ToArray)
        Assert.All(tblResent.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(lHeaderID, CLng(r("HeaderID"))))
        ' Four lines: the two cancelled originals stay, and the resend adds two pending copies.
        ' Each copy has its own address and the same header.
        Assert.Equal(4L, CLng(db.GetDataTable("SELECT COUNT(*) FROM [EmailLogLines]").Rows(0)(0)))
        Assert.Equal(lInProgressID, CLng(db.GetDataTable("SELECT [StatusID] FROM [EmailLogHeader]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AMailLineIsWrittenWithItsAddressesAndItsBodyFilledInLater()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' Both status IDs are looked up by their enum value in NumField1.
        Dim lCreatedID As Long = clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Created, ManageParameters.ReturnTypes.NumField1)
        Dim lPendingID As Long = clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, ManageParameters.ReturnTypes.NumField1)
        Assert.True(clsEmailLogHeader.InsertEmailLogHeader(New cls_EmailLogHeader With {.RunningNo = "EL0009", .Note = "Price list run"}, typConnection))
        ' Identity right after the header insert is the new header's ID.
        Dim lHeaderID As Long = db.Identity
        Dim typLine As New cls_EmailLogLines With {.HeaderID = lHeaderID, .Subject = "Price list 2027", .RefNo = "PL-2027", .StatusID = lCreatedID, .GroupStatusID = lCreatedID}
        ' InsertEmailLogLine_GetID sets typLine.ID, which the address rows below need.
        Assert.True(clsEmailLogLines.InsertEmailLogLine_GetID(typLine, typConnection))
        For Each sAddress In {"buyer@acme.test", "store@acme.test"}
            Assert.True(clsEmailLogLineAddress.InsertEmailLogLineAddress(New cls_EmailLogLineAddress With {.EmailLogLineID = typLine.ID, .EmailAddress = sAddress, .StatusID = lCreatedID}, typConnection))
        Next
        ' While the line and its addresses are only Created, nothing counts toward the send limit.
        Assert.Equal(0, clsEmailLogLines.GetEmailCount(60, typConnection))

        ' The body is merged later, and the line and one of its addresses become pending.
        typLine.Emailbody = "<p>Our prices from 1 March.</p>"
        typLine.StatusID = lPendingID
        typLine.GroupStatusID = lPendingID
        Assert.True(clsEmailLogLines.UpdateEmailLogLines_Emailbody(typLine, typConnection))
        ' The store's address is found by a WHERE clause on its text, then updated alone.
        Dim typAddress As cls_EmailLogLineAddress = clsEmailLogLineAddress.GetEmailLogLineAddress(" WHERE [EmailAddress] = 'store@acme.test'", typConnection)
        typAddress.StatusID = lPendingID
        Assert.True(clsEmailLogLineAddress.UpdateEmailLogLineAddress(typAddress, typConnection))

        Dim typRead As cls_EmailLogLines = clsEmailLogLines.GetEmailLogLines(typLine.ID, typConnection)
        Assert.Equal("<p>Our prices from 1 March.</p>", typRead.Emailbody)
        Assert.Equal("Price list 2027", typRead.Subject)
        ' Addresses come back in the order they were added, each with its own status: buyer still
        ' Created, store now pending.
        Assert.Equal({"buyer@acme.test " & lCreatedID, "store@acme.test " & lPendingID}, typRead.Addresses.Select(Function(a) a.EmailAddress & " " & a.StatusID).ToArray)
        Assert.Equal(lPendingID, clsEmailLogLineAddress.GetEmailLogLineAddress(typAddress.ID, typConnection).StatusID)
        ' Leaving out the store address's ID, the buyer's address is still found, but the store's
        ' own is not.
        Assert.True(clsEmailLogLineAddress.IsExist_EmailLogLineAddress("buyer@acme.test", typConnection, typAddress.ID))
        Assert.False(clsEmailLogLineAddress.IsExist_EmailLogLineAddress("store@acme.test", typConnection, typAddress.ID))
        ' The header's dataset holds one line, the one written above.
        Assert.Equal(1, clsEmailLogLines.GetEmailLogLinesDataSet(lHeaderID, typConnection).Tables(0).Rows.Count)
        ' The send limit counts a pending line once for each address it goes to.
        Assert.Equal(2, clsEmailLogLines.GetEmailCount(60, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADebtorsDefaultPhoneAndFaxAndTheUsersNameAreFoundForItsLetters()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The telephone and fax type IDs are looked up by their enum value in FlagField1.
        Dim lPhoneTypeID As Long = clsParamVar.GetID(typConnection, "TELEPHONE_TYPE", TelephoneType.Telephone, ManageParameters.ReturnTypes.FlagField1)
        Dim lFaxTypeID As Long = clsParamVar.GetID(typConnection, "TELEPHONE_TYPE", TelephoneType.Fax, ManageParameters.ReturnTypes.FlagField1)
        Dim lDebtorID As Long = Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('ACME', 'Acme Pty Ltd')")
        ' One parameterised insert serves every number below, in the order: type, owner ID, owner
        ' kind, number, default flag.
        Dim sAddPhone As String = "INSERT INTO [Telephone] ([TelephoneTypeID], [ReferenceID], [ReferenceType], [TelephoneNo], [IsDefault]) VALUES (@p0, @p1, @p2, @p3, @p4)"
        Add(typConnection, sAddPhone, lPhoneTypeID, lDebtorID, CInt(ReferenceType.DEBTOR), "02 9000 0001", 0)
        ' Of the two phones, the one with IsDefault 1 is the one expected.
        Add(typConnection, sAddPhone, lPhoneTypeID, lDebtorID, CInt(ReferenceType.DEBTOR), "02 9000 0002", 1)
        ' The debtor's only fax is not flagged default, and it is still the fax expected below.
        Add(typConnection, sAddPhone, lFaxTypeID, lDebtorID, CInt(ReferenceType.DEBTOR), "02 9000 0009", 0)
        ' A creditor's default number under the same ID is not the debtor's.
        Add(typConnection, sAddPhone, lFaxTypeID, lDebtorID, CInt(ReferenceType.CREDITOR), "03 8000 0000", 1)
        Dim lUserID As Long = Add(typConnection, "INSERT INTO [User] ([Username], [Name]) VALUES ('jo', 'Jo Citizen')")

        Assert.Equal("02 9000 0002", clsDocumentTemplate.GetDefaultTelephoneNo(lDebtorID, typConnection))
        Assert.Equal("02 9000 0009", clsDocumentTemplate.GetDefaultFaxNo(lDebtorID, typConnection))
        ' An ID that owns no numbers gives an empty string, not Nothing.
        Assert.Equal("", clsDocumentTemplate.GetDefaultFaxNo(lDebtorID + 1, typConnection))
        ' The user's ID is passed as text.
        Assert.Equal("Jo Citizen", clsDocumentTemplate.GetUserFullName(CStr(lUserID), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAuditEntryBroughtInKeepsItsUserAndTimeAndIsCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typEntry As New cls_AuditLog With {.UserID = 7, .AuditTime = #3/2/2027 9:30:00 AM#, .SourceEnum = EnumAuditLog_SourceName.Debtor, .ActionEnum = EnumAuditLog_Action.Edit,
                                               .ReferenceCode = "ACME", .Description = "Credit limit 5000", .AuditLogStandardMessageID = 3}
        ' With these two flags, the entry keeps the UserID and AuditTime it was given, as checked
        ' below.
        Assert.True(clsAuditLog.InsertAuditLog(typEntry, typConnection, False, True))
        Dim typRead As cls_AuditLog = clsAuditLog.GetAuditLog(" WHERE [ReferenceCode] = 'ACME'", typConnection)
        ' Ticks turn the time into a Long, so it fits one Long array with the user ID.
        Assert.Equal({7L, #3/2/2027 9:30:00 AM#.Ticks}, {typRead.UserID, typRead.AuditTime.Ticks})

        typRead.Description = "Credit limit 5000 (was 2000)"
        ' Only the description is changed. The user, the time and the standard message ID must
        ' come back unchanged.
        Assert.True(clsAuditLog.UpdateAuditLog(typRead, typConnection))
        Dim typAfter As cls_AuditLog = clsAuditLog.GetAuditLog(typRead.ID, typConnection)
        Assert.Equal("Credit limit 5000 (was 2000)", typAfter.Description)
        Assert.Equal({7L, #3/2/2027 9:30:00 AM#.Ticks, 3L}, {typAfter.UserID, typAfter.AuditTime.Ticks, typAfter.AuditLogStandardMessageID})
        ' An entry of this session is the session's user's, whatever user it holds.
        Assert.True(clsAuditLog.InsertAuditLog(New cls_AuditLog With {.UserID = 7, .SourceEnum = EnumAuditLog_SourceName.Debtor, .ActionEnum = EnumAuditLog_Action.Edit, .ReferenceCode = "ACME2"}, typConnection))
        Assert.Equal(typConnection.chlHandler.UserID, clsAuditLog.GetAuditLog(" WHERE [ReferenceCode] = 'ACME2'", typConnection).UserID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnEmailAddressIsFoundForTheKindOfContactThatHoldsIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lDebtorID As Long = Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('ACME', 'Acme Pty Ltd')")
        Dim lCreditorID As Long = Add(typConnection, "INSERT INTO [Creditor] ([Code], [Name]) VALUES ('SUPP', 'Supplies Ltd')")
        ' The apostrophe in the address must survive the SQL that GetSQL_SaveEmail builds. The
        ' same address goes to a debtor and to a creditor.
        For Each typEmail In {New cls_Email With {.ReferenceID = lDebtorID, .ReferenceType = ReferenceType.DEBTOR, .EmailAddress = "o'neill@acme.test", .IsDefault = 1},
                              New cls_Email With {.ReferenceID = lCreditorID, .ReferenceType = ReferenceType.CREDITOR, .EmailAddress = "o'neill@acme.test", .IsDefault = 1}}
            ' GetSQL_SaveEmail returns SQL text, which is executed here and must succeed.
            Assert.True(typConnection.dbcConnector.ExecSQL(clsEmail.GetSQL_SaveEmail(typEmail, typConnection)))
        Next

        Assert.Equal(lDebtorID, clsEmail.GetEmail_EmailAddress(ReferenceType.DEBTOR, "o'neill@acme.test", typConnection).ReferenceID)
        Assert.Equal(lCreditorID, clsEmail.GetEmail_EmailAddress(ReferenceType.CREDITOR, "o'neill@acme.test", typConnection).ReferenceID)
        ' With no prospect holding the address, an object is still returned, with ReferenceID 0.
        Assert.Equal(0L, clsEmail.GetEmail_EmailAddress(ReferenceType.PROSPECT, "o'neill@acme.test", typConnection).ReferenceID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAddressIsFoundByItsFieldsWithoutBeingSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The ADDRESS group's ID is found by its Code in CLIENT_PREFERENCES_GROUPNAME.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        ' The preference is set to Yes before any address is saved.
        Add(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@p0, 'DO_NOT_AUTOMATICALLY_GEOCODE', @p1)", lGroupID, clsYesNoVar.Yes(typConnection))
        ' SaveAddress returns the new address's ID, which the first lookup must find again.
        Dim lAddressID As Long = clsAddress.SaveAddress(New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}, typConnection)

        ' A trailing line break is no difference; another street or no fields at all find nothing.
        Assert.Equal(lAddressID, clsAddress.GetAddressID(New cls_Address With {.Address = "1 Main Street" & vbCrLf, .Suburb = "Springfield", .Postcode = "2000"}, typConnection))
        Assert.Equal(0L, clsAddress.GetAddressID(New cls_Address With {.Address = "3 Main Street", .Suburb = "Springfield", .Postcode = "2000"}, typConnection))
        Assert.Equal(0L, clsAddress.GetAddressID(New cls_Address, typConnection))
        ' A single Address row shows that none of the lookups saved an address.
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [Address]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
