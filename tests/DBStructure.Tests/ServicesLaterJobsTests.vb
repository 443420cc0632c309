''' <summary>
''' The services' later jobs on the stand-in database: records edited and saved again (data transfer jobs, shift notes,
''' document and e-mail templates), a mail run sent again, a purchase forecast queued by e-mail, and an address found by
''' its fields.
''' </summary>
Public Class ServicesLaterJobsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub DataTransferJobIsEditedAndItsStepsReplaced()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typJob As New cls_DT_Job With {.Code = "NIGHTLY", .Description = "Nightly orders", .Active = DBConnector.YesNoType.Yes}
        typJob.Actions.Add(New cls_DT_Action With {.Action = EnumActionType.Folder_Create, .TransferType = EnumTransferType.Local_PC, .SequenceNo = 1, .TargetDirectory = "/data/out"})
        typJob.Actions.Add(New cls_DT_Action With {.Action = EnumActionType.File_Copy, .TransferType = EnumTransferType.Local_PC, .SequenceNo = 2, .SourceDirectory = "/data/in", .SourceFile = "*.csv", .TargetDirectory = "/data/out"})
        Assert.True(clsDT_Job.InsertDT_Job(typConnection, typJob))
        Dim typRead As cls_DT_Job = clsDT_Job.GetDT_Job(typConnection, " WHERE [Code] = 'NIGHTLY'")

        ' The job is renamed, loses its first step and gains a new last one.
        typRead.Description = "Nightly orders, zipped"
        typRead.Actions.RemoveAt(0)
        typRead.Actions.Add(New cls_DT_Action With {.Action = EnumActionType.File_Zip, .TransferType = EnumTransferType.Local_PC, .SequenceNo = 3, .SourceDirectory = "/data/out", .SourceFile = "*.csv", .TargetDirectory = "/data/zip", .TargetFile = "orders.zip"})
        Assert.True(clsDT_Job.UpdateDT_Job(typConnection, typRead))

        Dim typAfter As cls_DT_Job = clsDT_Job.GetDT_Job(typConnection, " WHERE [ID] = " & typRead.ID)
        Assert.Equal("Nightly orders, zipped", typAfter.Description)
        Assert.Equal({EnumActionType.File_Copy, EnumActionType.File_Zip}, typAfter.Actions.Select(Function(a) a.Action).ToArray)
        Assert.Equal("orders.zip", typAfter.Actions(1).TargetFile)
        Assert.Equal(2L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [DT_Action]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ShiftNoteIsEditedAndDescribedByItsDayWorkCentreAndShift()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lWorkCentreID As Long = Add(typConnection, "INSERT INTO [MFG_WorkCentre] ([Code], [Description]) VALUES ('MIX', 'Mixing')")
        Dim lShiftID As Long = Add(typConnection, "INSERT INTO [Shift] ([Code], [Name]) VALUES ('DAY', 'Day shift')")
        Assert.True(clsNotes.InsertFML_Notes(New cls_FML_Notes With {.ShiftStartDate = #3/2/2027 6:00:00 AM#, .WorkCentreID = lWorkCentreID, .ShiftID = lShiftID,
                                                                     .Notes = "Short one operator", .NoteType = eNoteType.ShiftNotes}, typConnection))
        Dim typNote As cls_FML_Notes = clsNotes.GetFML_Notes(typConnection.dbcConnector.Identity, typConnection)

        typNote.Notes = "Short one operator until 10am"
        Assert.True(clsNotes.UpdateFML_Notes(typNote, typConnection))

        Dim typRead As cls_FML_Notes = clsNotes.GetFML_Notes(typNote.ID, typConnection)
        Assert.Equal("Short one operator until 10am", typRead.Notes)
        Assert.Equal(eNoteType.ShiftNotes, typRead.NoteType)
        Assert.Equal("2/03/2027" & vbNewLine & "MIX Shift DAY" & vbNewLine, typRead.GetAddedDescription(typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DocumentTemplateIsEditedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsDocumentTemplate.InsertDocumentTemplate(New cls_DocumentTemplate With {.Template_Code = "OVERDUE", .Template_Name = "Overdue reminder",
                                                                                             .Subject = "Your account is overdue", .Sender = "accounts@example.com"}, typConnection))
        Dim typTemplate As cls_DocumentTemplate = clsDocumentTemplate.GetDocumentTemplate(" WHERE [Template_Code] = 'OVERDUE'", typConnection)

        typTemplate.Subject = "Second notice: your account is overdue"
        typTemplate.Active = DBConnector.YesNoType.No
        Assert.True(clsDocumentTemplate.UpdateDocumentTemplate(typTemplate, typConnection))

        Dim typRead As cls_DocumentTemplate = clsDocumentTemplate.GetDocumentTemplate(typTemplate.ID, typConnection)
        Assert.Equal("Second notice: your account is overdue", typRead.Subject)
        Assert.Equal("Overdue reminder", typRead.Template_Name)
        Assert.Equal(DBConnector.YesNoType.No, typRead.Active)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub EmailTemplateIsEditedAndFoundForItsDocumentType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lInvoiceTypeID As Long = EmailJobsTests.AddEnumParam(typConnection, "EXPORT_MAILING_TYPE", "INVOICE", EnumEmailAndExportType.Invoice)
        Dim lAccountsID As Long = EmailJobsTests.AddEnumParam(typConnection, "EMAIL_TYPE", "ACCOUNTS", 0)
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "Invoice mail", .TemplateForID = lInvoiceTypeID, .Sender = "accounts@example.com",
                                                               .Subject = "Invoice <<INVOICENO>>", .Active = 1, .Filename = "Invoice <<INVOICENO>>", .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(New cls_EmailDocumentTemplate With {.TemplateName = "Statement mail", .TemplateForID = 0, .Sender = "", .Subject = "", .Active = 1, .Filename = "", .DefaultPath = ""}, typConnection))

        ' The template is renamed and sent to the debtor's accounts address from now on.
        Dim typRead As cls_EmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate(typTemplate.ID, typConnection)
        typRead.TemplateName = "Invoice mail to accounts"
        typRead.ReceiverEmailTypeID = lAccountsID
        Assert.True(clsEmailDocumentTemplate.UpdateEmailTemplate(typRead, typConnection))

        Assert.Equal("Invoice mail to accounts", clsEmailDocumentTemplate.GetEmailTemplate(typTemplate.ID, typConnection).TemplateName)
        Assert.Equal(lAccountsID, CLng(clsEmailDocumentTemplate.GetTemplateEmailTypeID(EnumEmailAndExportType.Invoice, typConnection)))
        Assert.True(clsEmailDocumentTemplate.IsExist_EmailTemplate(EnumEmailAndExportType.Invoice, typConnection))
        ' A name is taken only by another template.
        Assert.False(clsEmailDocumentTemplate.IsExist_EmailTemplate("Invoice mail to accounts", typConnection, typTemplate.ID))
        Assert.True(clsEmailDocumentTemplate.IsExist_EmailTemplate("Statement mail", typConnection, typTemplate.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub APurchaseForecastIsMailedToItsSupplier()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.PurchaseForecast, EnumEmailLogDetailRunType.PurchaseForecast)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.PurchaseForecast, "MAILMERGE_PURCHASE_ORDER", "Forecast <<ORDERNO>>", "FC_<<ORDERNO>>")
        Dim lCreditorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.CREDITOR, "planning@supplies.test")
        Dim lOrderID As Long = Add(typConnection, "INSERT INTO [PurchaseOrder] ([OrderNo], [SupplierID]) VALUES ('PO-12', @p0)", lCreditorID)

        Assert.True(New clsEmailLog.PurchaseForecast(typConnection).EmailPurchaseForecast(lOrderID, "PO-12"))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "Forecast PO-12", "FC_PO-12.pdf", "planning@supplies.test")
    End Sub

    <Fact>
    Public Sub AMailRunIsSentAgainWithEachOfItsLinesAndAddresses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Directory.Delete(EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.PurchaseOrder, EnumEmailLogDetailRunType.PurchaseOrder), True)
        Dim lCompleteID As Long = EmailJobsTests.AddEnumParam(typConnection, "EMAILLOG_STATUS", "COMPLETE", EnumEmailLogStatus.Complete)
        Dim lInProgressID As Long = EmailJobsTests.AddEnumParam(typConnection, "EMAILLOG_STATUS", "IN_PROGRESS", EnumEmailLogStatus.InProgress)
        EmailJobsTests.AddEnumParam(typConnection, "EMAILLOGDETAIL_STATUS", "CANCEL", EnumEmailLogDetailStatus.Cancel)
        Assert.True(New clsEmailLog.PurchaseOrder(typConnection).EmailPurchaseOrder(New List(Of Long) From {41, 42}))
        Dim lHeaderID As Long = CLng(db.GetDataTable("SELECT [ID] FROM [EmailLogHeader]").Rows(0)(0))
        Dim objLog As New clsEmailLog(typConnection)
        For Each drLine As DataRow In db.GetDataTable("SELECT [ID], [RefID] FROM [EmailLogLines] ORDER BY [ID]").Rows
            Add(typConnection, "INSERT INTO [EmailLogLineAddress] ([EmailAddress], [EmailLogLineID], [StatusID]) VALUES (@p0, @p1, 0)", "accounts" & drLine("RefID").ToString & "@acme.test", drLine("ID"))
            Assert.True(objLog.CancelEmail(CLng(drLine("ID"))))
        Next
        Assert.Equal(lCompleteID, CLng(db.GetDataTable("SELECT [StatusID] FROM [EmailLogHeader]").Rows(0)(0)))

        Assert.True(objLog.ResendEmail_ByLogHeaderID(lHeaderID))

        ' Each line of the run is queued again, pending, for its own address; the run is in progress again.
        Dim sPendingID As String = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID)
        Dim tblResent As DataTable = db.GetDataTable("SELECT L.[RefID], L.[StatusID], L.[HeaderID], A.[EmailAddress] FROM [EmailLogLines] L JOIN [EmailLogLineAddress] A ON A.[EmailLogLineID] = L.[ID] WHERE L.[StatusID] = " & sPendingID & " ORDER BY L.[ID]")
        Assert.Equal({"41 accounts41@acme.test", "42 accounts42@acme.test"}, tblResent.Rows.Cast(Of DataRow).Select(Function(r) r("RefID").ToString & " " & r("EmailAddress").ToString).ToArray)
        Assert.All(tblResent.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(lHeaderID, CLng(r("HeaderID"))))
        Assert.Equal(4L, CLng(db.GetDataTable("SELECT COUNT(*) FROM [EmailLogLines]").Rows(0)(0)))
        Assert.Equal(lInProgressID, CLng(db.GetDataTable("SELECT [StatusID] FROM [EmailLogHeader]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAddressIsFoundByItsFieldsWithoutBeingSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        Add(typConnection, "INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@p0, 'DO_NOT_AUTOMATICALLY_GEOCODE', @p1)", lGroupID, clsYesNoVar.Yes(typConnection))
        Dim lAddressID As Long = clsAddress.SaveAddress(New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}, typConnection)

        ' A trailing line break is no difference; another street or no fields at all find nothing.
        Assert.Equal(lAddressID, clsAddress.GetAddressID(New cls_Address With {.Address = "1 Main Street" & vbCrLf, .Suburb = "Springfield", .Postcode = "2000"}, typConnection))
        Assert.Equal(0L, clsAddress.GetAddressID(New cls_Address With {.Address = "3 Main Street", .Suburb = "Springfield", .Postcode = "2000"}, typConnection))
        Assert.Equal(0L, clsAddress.GetAddressID(New cls_Address, typConnection))
        Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT COUNT(*) FROM [Address]").Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
