''' <summary>
''' The services' last jobs of round 5 on the stand-in database: mails prepared from their debtor templates, merged with
''' the document's stored statement.
''' </summary>
Public Class ServicesLastJobsTests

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
        typConnection = TestDatabase.Connect()
        Dim lTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lTypeID, .DirectoryPath = "/srv/templates"}, typConnection))
        typConnection.chlHandler.ServerInterface = New FileServerStandIn
        Dim lOpenID As Long = TestDatabase.AddParam(typConnection, "GL_PERIOD_STATUS", "OPEN", eGL_Period_Status.OPEN)
        Dim dteStart As Date = New Date(Now.Year, Now.Month, 1)
        Dim typPeriod As New cls_FMS_GL_Calendar With {.YearID = 1, .GLPeriod = dteStart.ToString("yyyyMM"), .PeriodStartDate = dteStart, .PeriodEndDate = dteStart.AddMonths(1).AddSeconds(-1),
                                                       .PeriodName = "This month", .PeriodShortName = "Now", .PeriodStatusID = lOpenID}
        Assert.True(clsGL_Calendar.InsertFMS_GL_Calendar(typPeriod, typConnection))
        Return typPeriod
    End Function

    ''' <summary>The mailing type with the name of its stored statement, and its active template whose RTF body is on the server.</summary>
    Private Shared Function AddMailTemplate(typConnection As clsConnectionVars, eType As EnumEmailAndExportType, sStatementName As String, sStatement As String,
                                            sSubject As String, sFilename As String, sRtf As String) As cls_EmailDocumentTemplate
        Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Title]) VALUES (@p0, @p1, @p0)", sStatementName, sStatement)
        Dim lTypeID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Value], [NumField1]) VALUES ('EXPORT_MAILING_TYPE', @p0, @p0, @p1, @p2)", eType.ToString.ToUpper, sStatementName, CInt(eType))
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = sSubject, .TemplateForID = lTypeID, .Sender = "accounts@example.test",
                                                               .Subject = sSubject, .Active = 1, .Filename = sFilename, .DefaultPath = ""}
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        typConnection.chlHandler.ServerInterface.SaveFile(New SystemPublicInterface.cls_FileStructure With {.Filename = "/srv/templates\" & typTemplate.ID & ".rtf", .FileContent = System.Text.Encoding.ASCII.GetBytes(sRtf)})
        Return typTemplate
    End Function

    <Fact>
    Public Sub ADebtorsStatementIsMailedWithItsTemplateMergedFromTheStatementsStoredQuery()
        Dim typConnection As clsConnectionVars = Nothing
        Dim typPeriod As cls_FMS_GL_Calendar = ConnectWithTemplateServer(typConnection)
        AddMailTemplate(typConnection, EnumEmailAndExportType.DebtorStatement, "EMAIL_DEBTOR_STATEMENT",
                        "SELECT [Debtor].[DebtorName] AS [DebtorName], '%Current%' AS [Period] FROM [Debtor]",
                        "Statement <<STATEMENTMONTH>> for <<CUSTOMERNO>>", "<<CUSTOMERNO>>_<<STATEMENTMONTH>>",
                        "{\rtf1\ansi Dear {\field{\*\fldinst MERGEFIELD DebtorName}{\fldrslt x}}, your statement for {\field{\*\fldinst MERGEFIELD Period}{\fldrslt y}} (%StatementMonth%) is attached.}")
        Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D008', 'Other Stores')")
        Dim lDebtorID As Long = Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')")
        Assert.True(typConnection.dbcConnector.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lDebtorID, .ReferenceType = ReferenceType.DEBTOR, .EmailAddress = "accounts@acme.test", .IsDefault = 1}, typConnection)))

        Dim typOptions As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorStatementPrintingOption(lDebtorID, "D007", "Acme Stores", typPeriod, typConnection)

        Assert.Equal("Statement Now for D007", typOptions.Email.Subject)
        Assert.Equal("accounts@acme.test", typOptions.Email.Receiver)
        Assert.Contains("Dear Acme Stores, your statement for " & typPeriod.GLPeriod & " (This month) is attached.", typOptions.Email.Body)
        Assert.Equal("D007_" & typPeriod.GLPeriod, typOptions.ExportOptions.Filename)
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
        Add(typConnection, "INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText]) VALUES ('EMAIL_CREDIT_NOTE', 'CustomerName', 'Customer name')")
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('EMAIL_FIELD_MATCH_DEBTOR_CREDITNOTES', 'CUSTOMERNAME', 'Customer')")
        Dim lDebtorID As Long = Add(typConnection, "INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('D007', 'Acme Stores')")
        Assert.True(typConnection.dbcConnector.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.EmailTypeID = 0, .ReferenceID = lDebtorID, .ReferenceType = ReferenceType.DEBTOR, .EmailAddress = "accounts@acme.test", .IsDefault = 1}, typConnection)))
        Add(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [CustCode], [TotalAmount]) VALUES ('CN-1', @p0, 'D007', -40)", lDebtorID)
        Dim lCreditID As Long = Add(typConnection, "INSERT INTO [FMS_InvoiceHeader] ([InvoiceNo], [CustID], [CustCode], [TotalAmount]) VALUES ('CN-2', @p0, 'D007', -25)", lDebtorID)

        Dim typOptions As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorCreditNotesPrintingOption(lCreditID, typConnection)

        Assert.Equal("Credit note CN-2 for D007", typOptions.Email.Subject)
        Assert.Equal("accounts@acme.test", typOptions.Email.Receiver)
        Assert.Contains("Dear Acme Stores, credit note CN-2 is attached.", typOptions.Email.Body)
        Assert.Equal("CN_CN-2", typOptions.ExportOptions.Filename)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
