''' <summary>
''' The e-mail builders of the queue run that EmailJobsTests leaves: the transport documents and
''' alerts, the data wizard and a sales quote's pro forma invoice.
''' </summary>
Public Class EmailTransportAndReportJobsTests

    ''' <summary>A consignment for the debtor (and its sender or receiver), saved and numbered through the class's own call; returns it.</summary>
    Private Shared Function AddConsignment(typConnection As clsConnectionVars, lDebtorID As Long, Optional lSenderID As Long = 0, Optional lReceiverID As Long = 0) As cls_TMS_Consignment
        ' Sender and receiver IDs default to 0, so the debtor-only tests get a consignment with no
        ' linked sender or receiver. SenderName is what <<SENDERNAME>> resolves to in the
        ' in-transit subject.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .DebtorID = lDebtorID, .SenderID = lSenderID, .ReceiverID = lReceiverID, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders"}
        typConsignment.SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        typConsignment.ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"}
        ' One line of 4 cartons at 120.5 is enough to give the consignment note content.
        typConsignment.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 4, .Weight = 120.5D}}
        ' InsertConsignment fills ID and Consignment_Number on the object passed in. On an empty
        ' table the first number is CN000001, as the subjects below expect.
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        Return typConsignment
    End Function

    ''' <summary>A sender or receiver with one default e-mail address; returns its ID.</summary>
    Private Shared Function AddSenderReceiver(typConnection As clsConnectionVars, sCode As String, sAddress As String) As Long
        Dim db = typConnection.dbcConnector
        ' The code is used as both Code and Name.
        Assert.True(db.ExecSQL("INSERT INTO [SenderReceiver] ([Code], [Name]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sCode}}))
        ' Identity is read right after the INSERT, so it is this sender or receiver's ID.
        Dim lID As Long = db.Identity
        ' IsDefault 1 makes this the address the builders choose for the sender or receiver.
        ' EmailTypeID 0 ties it to no particular mail type.
        Assert.True(db.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lID, .ReferenceType = ReferenceType.SENDERRECEIVER, .EmailAddress = sAddress, .IsDefault = 1}, typConnection)))
        Return lID
    End Function

    ''' <summary>Switches a Yes/No client preference on.</summary>
    Private Shared Sub SwitchOn(typConnection As clsConnectionVars, sFieldName As String)
        ' The preference is filed under the TRANSPORT group of CLIENT_PREFERENCES_GROUPNAME, so
        ' the group's param row has to exist before the preference row.
        Dim lGroupID As Long = EmailJobsTests.AddEnumParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "TRANSPORT", 0)
        ' The switch is on when DefaultID is the ID of the Yes value, which is looked up rather
        ' than written as a number.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, @Name, @Yes)", New Hashtable From {{"@GroupID", lGroupID}, {"@Name", sFieldName}, {"@Yes", clsYesNoVar.Yes(typConnection)}}))
    End Sub

    ''' <summary>A depot saved through its class, with one default e-mail address; returns its ID.</summary>
    Private Shared Function AddDepot(typConnection As clsConnectionVars, sAddress As String) As Long
        ' The code SYD is what <<DEPOTCODE>> resolves to in the audit-log subject.
        Dim typDepot As New cls_TMS_Depot With {.Code = "SYD", .Name = "Sydney depot"}
        typDepot.Address = New cls_Address With {.Address = "5 Dock Road", .Suburb = "Botany", .Postcode = "2019"}
        Assert.True(clsTMS_Depot.InsertTMS_Depot(typDepot, typConnection))
        ' Identity is read straight after InsertTMS_Depot, so it is the new depot's ID. Both the
        ' e-mail row and the callers use it.
        Dim lID As Long = typConnection.dbcConnector.Identity
        Assert.True(typConnection.dbcConnector.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lID, .ReferenceType = ReferenceType.DEPOT, .EmailAddress = sAddress, .IsDefault = 1}, typConnection)))
        Return lID
    End Function

    <Fact>
    Public Sub AConsignmentNoteIsMailedToItsDebtor()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        ' PrepareQueue sets up the run and detail types for this mail kind and returns the folder
        ' that AddMailing and AssertQueued work in.
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Consignment, EnumEmailLogDetailRunType.ConsignmentNote)
        ' The template's subject and attachment name both carry merge fields. The asserts show the
        ' values they resolve to.
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Consignment_ForDebtor, "MAILMERGE_CONSIGNMENT", "Consignment <<CONSIGNMENTNO>> for <<CUSTOMERNO>>", "CN_<<CONSIGNMENTNO>>")
        ' There is no WHERE clause, so the BCC goes onto every template row. The only one is the
        ' template just added.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [EmailTemplate] SET [BCCEmail] = 'records@example.test'"))
        Dim typConsignment As cls_TMS_Consignment = AddConsignment(typConnection, EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test"))

        ' The consignment is queued by ID with the ForDebtor type. Its number is passed alongside.
        Assert.True(New clsEmailLog.Consignment(typConnection).EmailConsignment(typConsignment.ID, clsEmail_Consignment.EnumConsignmentEmailType.ForDebtor, typConsignment.Consignment_Number))

        ' For this builder the attachment name has ".pdf" added. For the POD builder below it does
        ' not, and each assert expects its own form.
        EmailJobsTests.AssertQueued(typConnection, sFolder, "Consignment CN000001 for ACME", "CN_CN000001.pdf", "freight@acme.test")
        ' The template's BCC is copied onto the queued line.
        Assert.Equal("records@example.test", typConnection.dbcConnector.GetDataTable("SELECT [BCC] FROM [EmailLogLines]").Rows(0)(0).ToString)
    End Sub

    <Fact>
    Public Sub AConsignmentsProofOfDeliveryIsMailedToItsDebtor()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Consignment_POD, EnumEmailLogDetailRunType.Consignment_POD)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Consignment_POD, "MAILMERGE_CONSIGNMENT_POD", "Delivered: <<CONSIGNMENTNO>>", "POD_<<CONSIGNMENTNO>>")
        Dim typConsignment As cls_TMS_Consignment = AddConsignment(typConnection, EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test"))

        Assert.True(New clsEmailLog.ConsignmentPOD(typConnection).EmailConsignmentPOD(typConsignment.ID, typConsignment.Consignment_Number))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "Delivered: CN000001", "POD_CN000001", "freight@acme.test")
    End Sub

    <Fact>
    Public Sub APickupNotificationIsMailedToTheConsignmentsSender()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.PickupNotification, EnumEmailLogDetailRunType.PickupNotification)
        ' With no attachment name on the template, the queued file is expected to be named
        ' "Consignment.pdf".
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.PickupNotification, "MAILMERGE_CONSIGNMENT_ALERT", "Pickup of <<CONSIGNMENTNO>>", "")
        Dim lSenderID As Long = AddSenderReceiver(typConnection, "S1", "dock@sender.test")
        ' The sender's ID is passed here, so the notice goes to the sender's default address
        ' instead of the debtor's.
        Dim typConsignment As cls_TMS_Consignment = AddConsignment(typConnection, EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test"), lSenderID)

        Assert.True(New clsEmailLog.PickupNotification(typConnection).EmailPickupNotification(typConsignment.ID, typConsignment.Consignment_Number))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "Pickup of CN000001", "Consignment.pdf", "dock@sender.test")
    End Sub

    <Fact>
    Public Sub AnInTransitAlertIsMailedToTheConsignmentsReceiverWhenSwitchedOn()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Consignment_InTransit_Alert, EnumEmailLogDetailRunType.Consignment_InTransit_Alert)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Consignment_InTransit_Alert, "MAILMERGE_CONSIGNMENT_ALERT", "<<CONSIGNMENTNO>> from <<SENDERNAME>> is on its way", "CN_<<CONSIGNMENTNO>>")
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [EmailTemplate] SET [BCCEmail] = 'records@example.test'"))
        ' The alert is sent only when this preference is on, which is why the test name says "when
        ' switched on".
        SwitchOn(typConnection, "CONSIGNMENT_IN_TRANSIT_ALERT")
        Dim lReceiverID As Long = AddSenderReceiver(typConnection, "R1", "goods-in@receiver.test")
        Dim typConsignment As cls_TMS_Consignment = AddConsignment(typConnection, EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test"), 0, lReceiverID)

        ' Unlike the builders above, this one takes only the consignment ID, with no number.
        Assert.True(New clsEmailLog.ConsignmentInTransitAlert(typConnection).EmailConsignmentInTransitAlert(typConsignment.ID))

        ' <<SENDERNAME>> resolves to the consignment's SenderName, and the mail goes to the
        ' receiver's default address.
        EmailJobsTests.AssertQueued(typConnection, sFolder, "CN000001 from Acme Pty Ltd is on its way", "CN_CN000001", "goods-in@receiver.test")
        Assert.Equal("records@example.test", typConnection.dbcConnector.GetDataTable("SELECT [BCC] FROM [EmailLogLines]").Rows(0)(0).ToString)
    End Sub

    <Fact>
    Public Sub AnInTransitAlertAttachesOnlyTheOrdersThirdPartyInvoice()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' Third party invoices are attached only with this preference switched on.
        SwitchOn(typConnection, "ATTACH_TPI_TO_IN_TRANSIT_EMAIL")
        ' A new GUID-named folder gives each run its own document store.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        ' The DocumentStorage directory type is pointed at the temp folder, so stored documents
        ' are read from there.
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = clsParamVar.GetID(typConnection, "DIRECTORY_TYPE", eDirectoryType.DocumentStorage, ManageParameters.ReturnTypes.NumField1), .DirectoryPath = sFolder}, typConnection))
        Assert.True(db.ExecSQL("INSERT INTO [CustomerOrder] ([OrderNo]) VALUES ('CO0001')"))
        Dim lOrderID As Long = db.Identity
        ' The consignment is inserted directly, with only a number and its order link. The
        ' attachment step follows that link to the order.
        Assert.True(db.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [CustomerOrderID]) VALUES ('CN000001', @OrderID)", New Hashtable From {{"@OrderID", lOrderID}}))
        ' The line only needs RefID, which is set to the consignment's ID taken straight after its
        ' INSERT.
        Dim typLine As New cls_EmailLogLines With {.RefID = db.Identity}
        ' An order with no stored documents has no invoice to attach.
        Assert.Empty(New clsEmail_ConsignmentInTransitAlert().GetMailAttachments(typLine, typConnection))
        ' The order's delivery photo is stored before its third party invoice; each file is named by its storage ID.
        For Each sCategory In {"CO_PHOTO", "CO_TPI"}
            ' Each document belongs to the order as a Customer_Order reference and gets its own
            ' category row, CO_PHOTO first and then CO_TPI.
            Dim colDocument As New Hashtable From {{"@RefTypeID", clsParamVar.GetID(typConnection, "DOC_STORAGE_REF_TYPE", e_DocumentStorage_RefType.Customer_Order, ManageParameters.ReturnTypes.NumField1)},
                {"@OrderID", lOrderID}, {"@CategoryID", TestDatabase.AddParam(typConnection, "DOCUMENT_STORAGE_CATEGORY", sCategory, 0)}, {"@Name", sCategory & ".pdf"}}
            Assert.True(db.ExecSQL("INSERT INTO [DocumentStorage] ([ReferenceTypeID], [ReferenceID], [CategoryID], [Filename]) VALUES (@RefTypeID, @OrderID, @CategoryID, @Name)", colDocument))
            ' The file is named by the document row's Identity and holds the category name, so its
            ' content shows which document was picked.
            File.WriteAllText(Path.Combine(sFolder, CStr(db.Identity)), sCategory)
        Next

        ' Single also fails the test if the photo is attached alongside the invoice.
        Dim typAttachment As System.Net.Mail.Attachment = New clsEmail_ConsignmentInTransitAlert().GetMailAttachments(typLine, typConnection).Single()

        ' The name comes from the Filename column and the content from the stored file. Here that
        ' gives "CO_TPI.pdf" and "CO_TPI".
        Assert.Equal("CO_TPI.pdf CO_TPI", typAttachment.Name & " " & New StreamReader(typAttachment.ContentStream).ReadToEnd())
        ' Disposing closes the file stream before the folder is deleted below.
        typAttachment.Dispose()
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The folder is removed only when every assert above has passed.
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub APickupInTransitAlertIsMailedToTheConsignmentsSenderWhenSwitchedOn()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Consignment_Pickup_InTransit_Alert, EnumEmailLogDetailRunType.Consignment_Pickup_InTransit_Alert)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Consignment_Pickup_InTransit_Alert, "MAILMERGE_CONSIGNMENT_ALERT", "<<CONSIGNMENTNO>> is picked up", "CN_<<CONSIGNMENTNO>>")
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [EmailTemplate] SET [BCCEmail] = 'records@example.test'"))
        ' This preference gates the pickup alert in the same way the receiver's in-transit alert
        ' is gated.
        SwitchOn(typConnection, "CONSIGNMENT_PICKUP_IN_TRANSIT_ALERT")
        Dim lSenderID As Long = AddSenderReceiver(typConnection, "S1", "dock@sender.test")
        Dim typConsignment As cls_TMS_Consignment = AddConsignment(typConnection, EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test"), lSenderID)

        ' The alert is queued by consignment ID alone. It goes to the sender's default address.
        Assert.True(New clsEmailLog.ConsignmentPickupInTransitAlert(typConnection).EmailConsignmentPickupInTransitAlert(typConsignment.ID))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "CN000001 is picked up", "CN_CN000001", "dock@sender.test")
        Assert.Equal("records@example.test", typConnection.dbcConnector.GetDataTable("SELECT [BCC] FROM [EmailLogLines]").Rows(0)(0).ToString)
    End Sub

    <Fact>
    Public Sub AConsignmentPreDeliveryBookingIsMailedToItsReceiver()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.ConsignPreDelivery, EnumEmailLogDetailRunType.ConsignPreDelivery)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.ConsignPreDelivery, "MAILMERGE_CONSIGNMENT_PRE_DELIVERY", "Delivery booking", "Booking")
        Dim lReceiverID As Long = AddSenderReceiver(typConnection, "R1", "goods-in@receiver.test")
        Dim typConsignment As cls_TMS_Consignment = AddConsignment(typConnection, EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "freight@acme.test"), 0, lReceiverID)
        ' The booking is made for the receiver, so the confirmation request goes to the receiver's
        ' default address.
        Dim typBooking As New cls_TMS_CNPreDelivery With {.SenderReceiverID = lReceiverID, .BookedWith = "Jo at the dock", .BookinDate = #3/12/2026#, .DateCreated = #3/10/2026#}
        ' The booking line ties the consignment to the booking, with the confirmed date matching
        ' the booked date.
        typBooking.CNPreDeliveryLines.Add(New cls_TMS_CNPreDeliveryLine With {.ConsignmentID = typConsignment.ID, .ConfirmedDeliveryDate = #3/12/2026#})
        Assert.True(clsCNPreDelivery.InsertTMS_CNPreDelivery(typBooking, typConnection))

        ' The booking object is passed in after it has been saved. The last argument is False in
        ' this case.
        Assert.True(clsCNPreDelivery.EmailConfirmationRequest(typConnection, typBooking, False))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "Delivery booking", "Booking", "goods-in@receiver.test")
    End Sub

    <Fact>
    Public Sub AManifestsNonScannedConsignmentsAlertIsMailedToItsDepot()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.ManifestConsignmentNonScannedAlert, EnumEmailLogDetailRunType.ManifestConsignmentNonScannedAlert)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.ManifestNonScannedConsignmentAlert, "MAILMERGE_MANIFEST_NON_SCANNED", "Not scanned on <<MANIFESTNO>>", "")
        Dim lDepotID As Long = AddDepot(typConnection, "night-shift@depot.test")
        ' From and to are the same depot, so the depot's address is the only one the alert can
        ' use.
        Dim typManifest As New cls_TMS_Manifest With {.FromDepotID = lDepotID, .ToDepotID = lDepotID, .FromLocationType = e_LocationType.Depot, .ToLocationType = e_LocationType.Depot}
        ' PopulateFromDepot fills the manifest from its depot before the insert. The insert
        ' numbers it SL00001, as the subject expects.
        clsTMS_Manifest.PopulateFromDepot(typManifest, typConnection)
        Assert.True(clsTMS_Manifest.InsertTMS_Manifest(typManifest, typConnection))

        Assert.True(New clsEmailLog.ManifestNonScannedAlert(typConnection).EmailConsignmentNonScannedAlert(typManifest.ID))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "Not scanned on SL00001", "Report", "night-shift@depot.test")
    End Sub

    <Fact>
    Public Sub NonScannedAlertsQueuedForAListOfConsignmentsCarryTheAlertsValueAsTheSingleAlertDoes()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' IDs 7 and 8 are passed without any consignments or queue set-up, because only the queued
        ' lines are checked.
        Assert.True(New clsEmailLog.ManifestNonScannedAlert(typConnection).EmailConsignmentNonScannedAlert(New List(Of Long) From {7, 8}))

        Dim tblLines As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [RefID], [RefNo], [NumField1] FROM [EmailLogLines] ORDER BY [ID]")
        ' Each row is joined as RefID|RefNo|NumField1. "7||32" means RefID 7, an empty RefNo and
        ' NumField1 32, and 8 gets the same value.
        Assert.Equal({"7||32", "8||32"}, tblLines.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & "|" & r(1).ToString & "|" & r(2).ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AConsignmentAuditLogIsMailedToTheDepotThatScannedIt()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.Consignment_AuditLog, EnumEmailLogDetailRunType.Consignment_AuditLog)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.Consignment_AuditLog, "MAILMERGE_CONSIGNMENT_AUDIT_LOG", "Scan audit at <<DEPOTCODE>>", "Audit")
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [EmailTemplate] SET [BCCEmail] = 'records@example.test'"))
        Dim lDepotID As Long = AddDepot(typConnection, "night-shift@depot.test")
        ' The device queued an audit-log report, and its scan was logged at the depot under that queue entry.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [PDA_ManifestQueue] ([UpdateType]) VALUES (@Type)", New Hashtable From {{"@Type", CInt(e_ManifestQueueAction.EmailAuditLogReport)}}))
        ' Identity is the new queue entry's ID. The scan log row and the audit-log mail are both
        ' keyed by it.
        Dim lQueueID As Long = typConnection.dbcConnector.Identity
        ' The scan records the depot, and that is how the mail finds its recipient.
        Assert.True(clsBarcodeScanLog.InsertBarcodeScanLog(New cls_BarcodeScanLog With {.Barcode = "CN000001001", .DepotID = lDepotID, .ManifestQueueID = lQueueID}, typConnection))

        ' The audit log is queued by the queue entry's ID, not by a consignment.
        Assert.True(New clsEmailLog.ConsignmentAuditLog(typConnection).EmailConsignmentAuditLog(lQueueID))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "Scan audit at SYD", "Audit", "night-shift@depot.test")
        Assert.Equal("records@example.test", typConnection.dbcConnector.GetDataTable("SELECT [BCC] FROM [EmailLogLines]").Rows(0)(0).ToString)
    End Sub

    <Fact>
    Public Sub ASalesQuotesProFormaInvoiceIsMailedToItsCustomer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.ProFormaInvoice_SalesQuote, EnumEmailLogDetailRunType.ProFormaInvoice_SalesQuote)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.ProFormaInvoice_SalesQuote, "MAILMERGE_SALES_QUOTE", "Pro forma invoice <<ORDERNO>>", "PF_<<DOCUMENTNO>>")
        Dim lDebtorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.DEBTOR, "accounts@acme.test")
        ' BackOrderNo '0' is joined to OrderNo with a hyphen, so both <<ORDERNO>> and
        ' <<DOCUMENTNO>> come out as Q-22-0.
        Assert.True(db.ExecSQL("INSERT INTO [SalesOrder_Quote] ([OrderNo], [BackOrderNo], [CustomerID]) VALUES ('Q-22', '0', @Debtor)", New Hashtable From {{"@Debtor", lDebtorID}}))

        ' Identity, read right after the INSERT, is the quote's ID, and the bare order number is
        ' passed alongside.
        Assert.True(New clsEmailLog.ProFormaInvoice_SalesQuote(typConnection).EmailProFormaInvoice_SalesQuote(db.Identity, "Q-22"))

        EmailJobsTests.AssertQueued(typConnection, sFolder, "Pro forma invoice Q-22-0", "PF_Q-22-0.pdf", "accounts@acme.test")
    End Sub

    <Fact>
    Public Sub ADataWizardReportIsMailedToTheRecipientsOfItsSchedule()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = EmailJobsTests.PrepareQueue(typConnection, EnumEmailLogRunType.DataWizard_Report, EnumEmailLogDetailRunType.DataWizardReport)
        EmailJobsTests.AddMailing(typConnection, sFolder, EnumEmailAndExportType.DataWizardReport, "MAILMERGE_DATAWIZARD_REPORT", "<<DWZ_NAME>>: <<DWZ_DESC>>", "<<DWZ_NAME>>")
        ' The PDF row's value is the enum value, so the "PDF" config text can be matched to a file
        ' type.
        EmailJobsTests.AddEnumParam(typConnection, "EMAIL_ATTACH_FILE_TYPE", "PDF", eEmailAttachFileType.PDF)
        ' The two TASKSCHEDULECONFIG rows are the config keys that the schedule's settings refer
        ' to by ID.
        Dim lRecipientsID As Long = EmailJobsTests.AddEnumParam(typConnection, "TASKSCHEDULECONFIG", "DATAWIZARDREPORT_EMAIL_RECIPIENTS", 0)
        Dim lOutputID As Long = EmailJobsTests.AddEnumParam(typConnection, "TASKSCHEDULECONFIG", "DATAWIZARDREPORT_OUTPUT_TYPE", 0)
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Sales", .Description = "Sales orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "Sales", .ViewAlias = "S", .ViewOrder = 1})
        ' The builder is saved first so that its ID can go onto the report.
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        ' The report is saved, then its schedule is set with its recipients and output type, as the report's screen does.
        Assert.True(clsDWZ_Report.InsertDWZReport(New cls_DWZ_Report(typConnection) With {.Name = "Open orders", .Description = "Orders not yet shipped", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}, typConnection))
        ' The report is read back by name to get its saved ID and schedule before the schedule is
        ' changed.
        Dim typReport As cls_DWZ_Report = clsDWZ_Report.GetDWZReport("WHERE [Name] = 'Open orders'", typConnection)
        With typReport._TaskSchedule
            .TaskType = eTaskType.DataWizardReport
            .ScheduleName = "Open orders"
            .Enabled = DBConnector.YesNoType.Yes
            .TaskFrequency.ScheduleType = eTaskScheduleType.RunManuallyOnRequest
            ' Recipients are given as text in the config value, and this address is the one the
            ' mail is expected to reach.
            .TaskScheduleConfig.Add(New cls_TaskScheduleConfig With {.TaskConfigID = lRecipientsID, .ConfigValue = "sales@example.test"})
            .TaskScheduleConfig.Add(New cls_TaskScheduleConfig With {.TaskConfigID = lOutputID, .ConfigValue = "PDF"})
        End With
        ' The update saves the schedule and its two config rows with the report.
        Assert.True(clsDWZ_Report.UpdateDWZReport(typReport, typConnection))

        ' The report is read again by ID so that the builder works from the saved schedule and its
        ' config.
        Assert.True(New clsEmailLog.DataWizard(typConnection).EmailDataWizardDocument(clsDWZ_Report.GetDWZReport(typReport.ID, typConnection), EnumEmailLogRunType.DataWizard_Report))

        ' The line keeps the output type as its attachment type, which the attachment step reads back as the enum.
        Assert.Equal(CInt(eEmailAttachFileType.PDF), CInt(typConnection.dbcConnector.GetDataTable("SELECT [NumField1] FROM [EmailLogLines]").Rows(0)(0)))
        ' The subject joins the report's name and description. The attachment is named after the
        ' report, with no extension added.
        EmailJobsTests.AssertQueued(typConnection, sFolder, "Open orders: Orders not yet shipped", "Open orders", "sales@example.test")
    End Sub

End Class
