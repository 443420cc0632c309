''' <summary>
''' The services' mail jobs on the stand-in database: a pickup in-transit alert's attachment, the accounts e-mail list and
''' its grid, a data transfer job's mail steps and a references document list.
''' </summary>
Public Class ServicesEmailListsAndMailStepsTests

    <Fact>
    Public Sub APickupInTransitAlertIsSentWithTheConsignmentPrintedIntoItsAttachment()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        ' This is a one-line consignment with a sender, a receiver and a dated header, enough for
        ' it to be printed.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders",
            .ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 4, .Weight = 120.5D}}}
        ' The insert fills the consignment's ID and number, and the e-mail log line below uses
        ' both.
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        ' RefID points the log line at the consignment. TextField3 becomes the attachment's file
        ' name with ".pdf" added, so "CN_" and the number give CN_CN000001.pdf.
        Dim typLine As New cls_EmailLogLines With {.RefID = typConsignment.ID, .TextField3 = "CN_" & typConsignment.Consignment_Number}
        Dim lstAttachments As List(Of System.Net.Mail.Attachment) = Nothing
        Dim bPreviewShown As Boolean

        ' PreviewMarkup runs the call and sets bPreviewShown if a print preview appeared while the
        ' attachments were being built.
        AreaPrintTests.PreviewMarkup(typConnection, Sub() lstAttachments = New clsEmail_ConsignPickupInTransitAlert().GetMailAttachments(typLine, typConnection), bPreviewShown)

        ' No preview was shown, so the consignment is printed straight into the attachment without
        ' any user step.
        Assert.False(bPreviewShown)
        ' The single attachment's name and the first four characters of its stream are checked
        ' together. "%PDF" is the header that every PDF file starts with.
        Assert.Equal("CN_CN000001.pdf %PDF", lstAttachments.Single().Name & " " & New IO.StreamReader(lstAttachments.Single().ContentStream).ReadToEnd().Substring(0, 4))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnAccountsEmailListIsCheckedAsItsGridShowsIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim objEmail As New clsEmail
        ' The Using block disposes the grid. SetTableStyle is applied to it before validation,
        ' matching how the screen prepares it.
        Using grdEmails As New Windows.Forms.DataGrid
            objEmail.SetTableStyle(grdEmails, typConnection)
            ' The kept address has e-mail type 3 and is marked as the default.
            Dim typKept As New cls_Email With {.EmailTypeID = 3, .EmailAddress = "accounts@acme.test", .IsDefault = 1}
            ' A removed row's default does not count against the kept one.
            Assert.True(objEmail.ValidateEmail({typKept, New cls_Email With {.EmailTypeID = 3, .EmailAddress = "old@acme.test", .IsDefault = 1, ._IsDeleted = True}}, typConnection))
            ' A passing validation logs nothing.
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

            ' When a second address marked default is added with another type, 4, validation fails
            ' and logs a message whose history ends with " Email_1".
            Assert.False(objEmail.ValidateEmail({typKept, New cls_Email With {.EmailTypeID = 4, .EmailAddress = "sales@acme.test", .IsDefault = 1}}, typConnection))
            Assert.EndsWith(" Email_1", typConnection.chlHandler.GetMessageHistory())
        End Using
    End Sub

    <Fact>
    Public Sub AnAddressRemovedFromTheEmailGridIsDeletedWhenTheListIsSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' An ACCOUNTS e-mail type and a debtor are created to own the two addresses.
        Dim lTypeID As Long = EmailJobsTests.AddEnumParam(typConnection, "EMAIL_TYPE", "ACCOUNTS", 1)
        Dim lDebtorID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('ACME', 'Acme Pty Ltd')")
        ' Both addresses are saved straight through the save SQL, and only the first one is marked
        ' as default.
        For Each sAddress In {"accounts@acme.test", "old@acme.test"}
            Assert.True(typConnection.dbcConnector.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = lTypeID, .ReferenceID = lDebtorID, .ReferenceType = ReferenceType.DEBTOR,
                                                                                                        .EmailAddress = sAddress, .IsDefault = If(sAddress = "old@acme.test", 0, 1)}, typConnection)))
        Next
        Dim objEmail As New clsEmail
        ' This test uses a StdGrid because the grid's data source is read below as a DataSet,
        ' whose row is deleted the way the screen would delete it.
        Using grdEmails As New ICSGrid.StdGrid
            objEmail.SetTableStyle(grdEmails, typConnection)
            ' SetGrid loads the debtor's saved addresses into the grid.
            clsEmail.SetGrid(grdEmails, ReferenceType.DEBTOR, lDebtorID, typConnection)
            ' The user deletes the old address in the grid, then saves.
            CType(grdEmails.DataSource, DataSet).Tables(0).Select("EmailAddress = 'old@acme.test'").Single().Delete()
            Dim typEmails() As cls_Email = Nothing
            ' Populate_Email reads the grid back into cls_Email objects. The row deleted in the
            ' grid has to come back in a form whose save SQL removes it, or the final read would
            ' still list it.
            Assert.True(objEmail.Populate_Email(grdEmails, typEmails, typConnection))
            For Each typEmail In typEmails
                Dim sSQL As String = clsEmail.GetSQL_SaveEmail(typEmail, typConnection)
                ' An empty SQL string means that entry has nothing to save, so it is skipped.
                If sSQL <> "" Then Assert.True(typConnection.dbcConnector.ExecSQL(sSQL))
            Next
        End Using

        ' Only the kept address is left for the debtor after the save loop.
        Assert.Equal({"accounts@acme.test"}, clsEmail.GetEmails(ReferenceType.DEBTOR, lDebtorID, typConnection).Select(Function(e) e.EmailAddress).ToArray())
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ADataTransferJobsExtractStepSavesTheAttachmentsOfTheMailsItFinds()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A GUID in "N" format gives each run its own work folder under the temp path.
        Dim sWork As String = Path.Combine(Path.GetTempPath(), "ServicesEmailListsAndMailStepsTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(sWork, "in"))
        ' This is a multipart mail with the boundary XX, holding a plain-text body and one CSV
        ' attachment named orders.csv.
        File.WriteAllText(Path.Combine(sWork, "in", "000000000001.eml"), String.Join(vbCrLf, {
            "From: orders@acme.test", "Subject: Orders", "Content-Type: multipart/mixed; boundary=""XX""", "",
            "--XX", "Content-Type: text/plain", "", "Today's orders are attached.", "",
            "--XX", "Content-Type: text/csv; name=""orders.csv""", "Content-Disposition: attachment; filename=""orders.csv""", "", "CO-7,12", "--XX--", ""}))
        ' This file does not match the *.eml pattern, so the extract step must ignore it.
        File.WriteAllText(Path.Combine(sWork, "in", "notes.txt"), "not a mail")
        Dim typJob As New cls_DT_Job With {.Code = "MAILIN", .Description = "Orders by mail", .Active = DBConnector.YesNoType.Yes}
        ' Step 1 creates the output folder. The extract in step 2 writes into it, and the actions
        ' run in SequenceNo order.
        typJob.Actions.Add(New cls_DT_Action With {.Action = EnumActionType.Folder_Create, .TransferType = EnumTransferType.Local_PC, .SequenceNo = 1, .TargetDirectory = Path.Combine(sWork, "out")})
        ' Step 2 reads every *.eml file in the input folder and saves the attachments it finds to
        ' the output folder.
        typJob.Actions.Add(New cls_DT_Action With {.Action = EnumActionType.Email_ExtractAttachment, .TransferType = EnumTransferType.Local_PC, .SequenceNo = 2,
                                                   .SourceDirectory = Path.Combine(sWork, "in"), .SourceFile = "*.eml", .TargetDirectory = Path.Combine(sWork, "out")})
        Assert.True(clsDT_Job.InsertDT_Job(typConnection, typJob))

        ' The job reports its result as the string "True" rather than as a Boolean.
        Assert.Equal("True", clsDT_Job.ExecuteDataTransferJob(typConnection, "MAILIN"))

        ' Only the attachment is written: neither the text body nor anything from notes.txt ends
        ' up in the output folder.
        Assert.Equal({"orders.csv"}, Directory.GetFiles(Path.Combine(sWork, "out")).Select(Function(f) Path.GetFileName(f)).ToArray())
        ' StartsWith allows for a line ending being kept after the attachment's content.
        Assert.StartsWith("CO-7,12", File.ReadAllText(Path.Combine(sWork, "out", "orders.csv")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        ' The work folder is only removed when every assertion above has passed.
        Directory.Delete(sWork, True)
    End Sub

    <Fact>
    Public Sub ADataTransferJobsGetMailStepSavesEachMailOfTheMailboxAndEmptiesIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sWork As String = Path.Combine(Path.GetTempPath(), "ServicesEmailListsAndMailStepsTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(sWork, "mailbox"))
        File.WriteAllText(Path.Combine(sWork, "mailbox", "1"), "Subject: Orders" & vbCrLf & vbCrLf & "CO-7,12" & vbCrLf)
        ' The second body line begins with a dot, which POP3 doubles in transit. The saved copy is
        ' expected back with a single leading dot.
        File.WriteAllText(Path.Combine(sWork, "mailbox", "2"), "Subject: Stock" & vbCrLf & vbCrLf & ".WIDGET,4" & vbCrLf)
        ' A local POP3 server serves the files in the mailbox folder to this user and password,
        ' and its Port goes into the action below.
        Using srvMail As New Pop3Server.MailboxServer(Path.Combine(sWork, "mailbox"), "orders", "secret")
            Dim typJob As New cls_DT_Job With {.Code = "MAILGET", .Description = "Orders mailbox", .Active = DBConnector.YesNoType.Yes}
            ' The get-mail step downloads from that server into the "in" folder, which the step
            ' itself has to create.
            typJob.Actions.Add(New cls_DT_Action With {.Action = EnumActionType.Email_GetEmail, .TransferType = EnumTransferType.Local_PC, .SequenceNo = 1, .TargetDirectory = Path.Combine(sWork, "in"),
                                                       .IPAddress = "127.0.0.1", .PortNo = srvMail.Port, .Username = "orders", .Password = "secret"})
            Assert.True(clsDT_Job.InsertDT_Job(typConnection, typJob))

            Assert.Equal("True", clsDT_Job.ExecuteDataTransferJob(typConnection, "MAILGET"))
        End Using

        ' Each mail is saved under its number on the server, as .eml; the mailbox is left empty.
        Dim sSaved() As String = Directory.GetFiles(Path.Combine(sWork, "in")).OrderBy(Function(f) f).ToArray
        ' Each saved name starts with the 12-digit message number and a dot, as in 000000000001.
        ' The rest of the name is not fixed, so only the first 13 characters are compared.
        Assert.Equal({"000000000001.", "000000000002."}, sSaved.Select(Function(f) Path.GetFileName(f).Substring(0, 13)).ToArray)
        Assert.True(sSaved.All(Function(f) f.EndsWith(".eml")))
        ' Each file holds exactly the mail as it sits in the mailbox, including the single leading
        ' dot.
        Assert.Equal({"Subject: Orders" & vbCrLf & vbCrLf & "CO-7,12" & vbCrLf, "Subject: Stock" & vbCrLf & vbCrLf & ".WIDGET,4" & vbCrLf}, sSaved.Select(Function(f) File.ReadAllText(f)).ToArray)
        ' Once the mails are saved, the server's mailbox folder is left empty.
        Assert.Empty(Directory.GetFiles(Path.Combine(sWork, "mailbox")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sWork, True)
    End Sub

    <Fact>
    Public Sub AReferencesDocumentListIsEditedInItsGridAndAFilesDetailsUpdated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' This is the file record for reference 40. Its local name is used below to find its ID.
        Dim typFile As New cls_DocumentFile With {.ReferenceID = 40, .LocalName = "contract.pdf", .NameOnServer = "40_1.pdf", .DocumentFileType = "pdf",
                                                  .Description = "Contract", .SavedDate = #2026-05-04#, .Version = 1, .Active = DBConnector.YesNoType.Yes}
        Assert.True(clsDocumentFile.InsertDocumentFile(typFile, typConnection))
        Dim lFileID As Long = clsDocumentFile.GetDocumentFileID("contract.pdf", typConnection)
        Using grdFiles As New ICSGrid.DBGrid
            ' The grid is filled with reference 40's files, which at this point is only the
            ' contract.
            grdFiles.DataSource = typConnection.dbcConnector.GetDataTable(clsDocumentFile.GetSQL_DocumentFile(" WHERE [ReferenceID] = 40", typConnection)).DefaultView

            ' AddToGrid adds a row for the new file to the grid's view.
            clsDocumentFile.AddToGrid(grdFiles, New cls_DocumentFile With {.ReferenceID = 40, .LocalName = "plan.pdf", .NameOnServer = "40_2.pdf", .DocumentFileType = "pdf",
                                                                            .Description = "Site plan", .SavedDate = #2026-05-06#, .Version = 1, .Active = DBConnector.YesNoType.Yes}, typConnection)
            ' Row 1 is the added row, which comes after the contract row at index 0.
            Assert.Equal("Site plan", clsDocumentFile.RetrieveFromGrid(grdFiles, 1, typConnection).Description)
            ' RemoveFromGrid removes a row by file ID. Only the grid changes, because the record
            ' is still read and updated below.
            clsDocumentFile.RemoveFromGrid(grdFiles, lFileID, typConnection)
            Assert.Equal({"plan.pdf"}, CType(grdFiles.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) r("LocalName").ToString).ToArray)
        End Using

        ' The removed file's record can still be read from the database by its ID.
        Dim typRead As cls_DocumentFile = clsDocumentFile.DocumentFile(lFileID, typConnection)
        typRead.Description = "Signed contract"
        Assert.True(clsDocumentFile.UpdateDocumentFile(typRead, typConnection))
        Assert.Equal("Signed contract", clsDocumentFile.DocumentFile(lFileID, typConnection).Description)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
