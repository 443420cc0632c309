''' <summary>
''' The e-mail builders of the queue run that EmailQueueTests leaves: the generic builder (a
''' customer order's despatch docket) and the other documents' own builders.
''' </summary>
Public Class EmailJobsTests

    ''' <summary>Adds one row of a parameter list whose NumField1 holds the enum value, and returns its ID.</summary>
    Private Shared Function AddEnumParam(typConnection As clsConnectionVars, sParam As String, sCode As String, iEnum As Integer, Optional sTextField1 As String = "") As Long
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES (@Param, @Code, @Code, @Enum, @Text)",
                                                       New Hashtable From {{"@Param", sParam}, {"@Code", sCode}, {"@Enum", iEnum}, {"@Text", sTextField1}}))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>The statuses and numbering of the queue, the run types of one document, and the EMAIL_TEMPLATE folder.</summary>
    Private Shared Function PrepareQueue(typConnection As clsConnectionVars, eRunType As EnumEmailLogRunType, eDetailRunType As EnumEmailLogDetailRunType) As String
        AddEnumParam(typConnection, "EMAILLOG_STATUS", "PENDING", EnumEmailLogStatus.Pending)
        For Each eStatus In {EnumEmailLogDetailStatus.Created, EnumEmailLogDetailStatus.Pending, EnumEmailLogDetailStatus.CreateEmailFailed}
            AddEnumParam(typConnection, "EMAILLOGDETAIL_STATUS", eStatus.ToString.ToUpper, eStatus)
        Next
        AddEnumParam(typConnection, "EMAILLOG_RUN_TYPE", eRunType.ToString.ToUpper, eRunType)
        AddEnumParam(typConnection, "EMAILLOGDETAIL_RUN_TYPE", eDetailRunType.ToString.ToUpper, eDetailRunType)
        TestDatabase.AddAutoNumber(typConnection, "EMAIL_LOG_HEADER", "EmailLogHeader", "RunningNo", "EL")
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "EmailJobsTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Dim lTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lTypeID, .DirectoryPath = sFolder}, typConnection))
        Return sFolder
    End Function

    ''' <summary>An active template for the mailing type, with its RTF body in the template folder.</summary>
    Private Shared Sub AddTemplate(typConnection As clsConnectionVars, sFolder As String, lMailTypeID As Long, sSubject As String, sFilename As String)
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = sSubject, .TemplateForID = lMailTypeID, .Sender = "office@example.test",
                                                               .Subject = sSubject, .Active = 1, .Filename = sFilename, .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".RTF"), "{\rtf1\ansi Please find the document attached.}")
    End Sub

    <Fact>
    Public Sub ACustomerOrdersDespatchDocketIsBuiltByTheGenericBuilderForTheCustomerOfTheOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        Dim sFolder As String = PrepareQueue(typConnection, EnumEmailLogRunType.CustomerOrder, EnumEmailLogDetailRunType.CustomerOrder)
        Dim lDebtorTypeID As Long = AddEnumParam(typConnection, "CRM_REFERENCE_TYPE", "DEBTOR", ReferenceType.DEBTOR)
        ' The mailing type's statement names the document's receiver (NumField4), and its flag sends it through the generic builder.
        Assert.True(db.ExecSQL("INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES ('CUSTOMER_ORDER_RECEIVER', 'SELECT [CustomerID] AS [ReceiverID] FROM [CustomerOrder] WHERE [ID] = %DocumentID%', 'Customer order receiver')"))
        Dim lStatementID As Long = db.Identity
        Assert.True(db.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField3], [NumField4], [FlagField1], [TextField1]) VALUES ('EXPORT_MAILING_TYPE', 'CUSTOMER_ORDER', 'Customer order', @Enum, @Receiver, @Statement, 1, 'MAILMERGE_CUSTOMER_ORDER')",
                               New Hashtable From {{"@Enum", CInt(EnumEmailAndExportType.CustomerOrder)}, {"@Receiver", lDebtorTypeID}, {"@Statement", lStatementID}}))
        AddTemplate(typConnection, sFolder, db.Identity, "Order <<ORDERNO>> despatched", "Docket_<<ORDERNO>>")
        Assert.True(db.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('ACME', 'Acme Pty Ltd')"))
        Dim lDebtorID As Long = db.Identity
        Assert.True(db.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lDebtorID, .ReferenceType = ReferenceType.DEBTOR, .EmailAddress = "orders@acme.test", .IsDefault = 1}, typConnection)))
        Assert.True(db.ExecSQL("INSERT INTO [CustomerOrder] ([OrderNo], [CustomerID], [Reference]) VALUES ('CO-7', @Debtor, 'PO 55')", New Hashtable From {{"@Debtor", lDebtorID}}))
        Dim lOrderID As Long = db.Identity

        Assert.True(New clsEmailLog.CustomerOrder(typConnection).EmailCustomerOrder(lOrderID, "PO 55"))
        Assert.True(New clsEmailLog(typConnection).CreateOutstandingEmail())

        Dim tblLines As DataTable = clsEmailLogLines.GetEmailLogLinesByStatus(EnumEmailLogDetailStatus.Pending, typConnection).Tables(0)
        Assert.Equal(1, tblLines.Rows.Count)
        Assert.Equal("Order CO-7 despatched", tblLines.Rows(0)("Subject").ToString)
        Assert.Equal("Docket_CO-7.pdf", db.GetDataTable("SELECT [TextField3] FROM [EmailLogLines]").Rows(0)(0).ToString)
        Assert.Equal({"orders@acme.test"}, db.GetDataTable("SELECT [EmailAddress] FROM [EmailLogLineAddress]").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

End Class
