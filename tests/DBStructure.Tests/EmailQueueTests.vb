''' <summary>
''' The e-mail queue run (clsEmailLog): queued lines are built into mails from their template (an
''' RTF file in the EMAIL_TEMPLATE folder of DirectoryConfig) and left Pending for the sender.
''' </summary>
Public Class EmailQueueTests

    ''' <summary>Adds one row of a parameter list whose NumField1 holds the enum value, and returns its ID.</summary>
    Private Shared Function AddEnumParam(typConnection As clsConnectionVars, sParam As String, sCode As String, iEnum As Integer, Optional sTextField1 As String = "") As Long
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES (@Param, @Code, @Code, @Enum, @Text)",
                                                       New Hashtable From {{"@Param", sParam}, {"@Code", sCode}, {"@Enum", iEnum}, {"@Text", sTextField1}}))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>The statuses and numbering of the queue, and the EMAIL_TEMPLATE folder holding the template file of the given template ID.</summary>
    Private Shared Function PrepareQueue(typConnection As clsConnectionVars) As String
        AddEnumParam(typConnection, "EMAILLOG_STATUS", "PENDING", EnumEmailLogStatus.Pending)
        For Each eStatus In {EnumEmailLogDetailStatus.Created, EnumEmailLogDetailStatus.Pending, EnumEmailLogDetailStatus.CreateEmailFailed}
            AddEnumParam(typConnection, "EMAILLOGDETAIL_STATUS", eStatus.ToString.ToUpper, eStatus)
        Next
        TestDatabase.AddAutoNumber(typConnection, "EMAIL_LOG_HEADER", "EmailLogHeader", "RunningNo", "EL")
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "EmailQueueTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Dim lTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lTypeID, .DirectoryPath = sFolder}, typConnection))
        Return sFolder
    End Function

    <Fact>
    Public Sub CrmReminderIsBuiltFromItsTemplateAndLeftPendingForTheAssignedUser()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection)
        AddEnumParam(typConnection, "EMAILLOG_RUN_TYPE", "CRM_NOTES", EnumEmailLogRunType.CRM_Notes)
        AddEnumParam(typConnection, "EMAILLOGDETAIL_RUN_TYPE", "CRM_NOTES", EnumEmailLogDetailRunType.CRM_Notes)
        Dim lMailTypeID As Long = AddEnumParam(typConnection, "EXPORT_MAILING_TYPE", CStr(CInt(EnumEmailAndExportType.CRM_Notes)), EnumEmailAndExportType.CRM_Notes, "MAILMERGE_CRM_NOTES")
        TestDatabase.AddAutoNumber(typConnection, "CRM_NOTES", "CRM_Notes", "TxnNo", "CN")
        Dim lNoteTypeID As Long = AddEnumParam(typConnection, "CRM_NOTES_TYPE", "GENERAL", 0)
        Assert.True(db.ExecSQL("INSERT INTO [User] ([Username], [Name], [Email]) VALUES ('ANNA', 'Anna Lee', 'anna@example.test'), ('BOB', 'Bob Stone', 'bob@example.test')"))
        Dim typNote As New cls_CRM_Notes With {.TxnDate = #2026-06-17#, .Detail = "Call about the renewal", .NotesTypeID = lNoteTypeID,
                                               .AssignedToUserID = clsUser.GetUserID("ANNA", typConnection), .ManagerID = clsUser.GetUserID("BOB", typConnection)}
        Assert.True(clsCRM_Notes.InsertCRM_Notes(typNote, typConnection))
        typNote = clsCRM_Notes.GetCRM_Notes(typNote.ID, typConnection)
        ' The queue runs in a signed-in session.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typNote.ManagerID)
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "CRM reminder", .TemplateForID = lMailTypeID, .Sender = "crm@example.test",
                                                               .Subject = "Reminder <<NOTETXNNO>>", .Active = 1, .Filename = "", .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".RTF"), "{\rtf1\ansi Please call the customer.}")
        Dim objLog As New clsEmailLog(typConnection)

        Assert.True(New clsEmailLog.CRM_Notes(typConnection).EmailCRMReminder(typNote.ID, typNote.TxnNo))
        Assert.True(objLog.CreateOutstandingEmail())

        Dim tblLines As DataTable = db.GetDataSet("SELECT [ID], [Subject], [Sender], [CC], [StatusID], [Emailbody] FROM [EmailLogLines]").Tables(0)
        Assert.Equal(1, tblLines.Rows.Count)
        Assert.Equal("Reminder " & typNote.TxnNo, tblLines.Rows(0)("Subject").ToString)
        Assert.Equal("crm@example.test", tblLines.Rows(0)("Sender").ToString)
        Assert.Equal("bob@example.test", tblLines.Rows(0)("CC").ToString)
        Assert.Equal(CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection)), CLng(tblLines.Rows(0)("StatusID")))
        Assert.Contains("Please call the customer.", tblLines.Rows(0)("Emailbody").ToString)
        Assert.Equal({"anna@example.test"}, db.GetDataSet("SELECT [EmailAddress] FROM [EmailLogLineAddress] WHERE [EmailLogLineID] = " & CLng(tblLines.Rows(0)("ID"))).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub AttachmentOfALineIsStoredAndSavedBackToDisk()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "EmailQueueTests-" & Guid.NewGuid().ToString("N") & ".pdf")
        File.WriteAllBytes(sFile, {37, 80, 68, 70, 0, 255})
        Dim bytContent As Byte() = clsEmailLogLinesAttachment.GetFileContent(sFile, typConnection)

        Assert.True(clsEmailLogLinesAttachment.InsertEmailLogLinesAttachment(New cls_EmailLogLinesAttachment With {.EmaiLlogLinesID = 7, .FileName = "INV-42.pdf", .FileSzie = bytContent.Length, .Attachment = bytContent}, typConnection))
        Dim typRead As cls_EmailLogLinesAttachment = clsEmailLogLinesAttachment.GetEmailLogLinesAttachment_EmailLogLinesID(7, typConnection)
        Assert.True(clsEmailLogLinesAttachment.SaveToLocalDisk(sFile & ".copy", typRead.Attachment, typConnection))

        Assert.Equal("INV-42.pdf", typRead.FileName)
        Assert.Equal(File.ReadAllBytes(sFile), File.ReadAllBytes(sFile & ".copy"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        File.Delete(sFile)
        File.Delete(sFile & ".copy")
    End Sub

End Class
