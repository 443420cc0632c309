' Tests the mail, print, template, mail queue and import code against a database. Each test gets
' its connection from TestDatabase.Connect, drives one of clsMail, clsPrinting with
' clsPrintingFormat, clsDocumentTemplate, clsEmailDocumentTemplate, clsEmailLog or clsImport, and
' then checks the rows, PDF or SMTP traffic left behind. Most tests that expect success end by
' asserting that the chlHandler message history is empty, so any reported error fails them; tests
' that expect failure assert on that history instead. The import tests share
' AddProductImportTemplate, which seeds the Param rows for a template. They then call
' LoadInputFile, DisplayInGrid and ProcessImportedTable, in that order, before reading counts or
' saving.
Imports System.Text.RegularExpressions

''' <summary>
''' Communication: sending a mail (clsMail, to the SMTP stand-in on this machine), printing a
''' stored print format to PDF (clsPrintingFormat, clsPrinting), document templates and imports.
''' </summary>
Public Class CommunicationTests

    ''' <summary>
    ''' Counts page objects by scanning the whole PDF as text for "/Type /Page", with any whitespace
    ''' between the two names. The lookahead refuses a following "s" or word character, so the page
    ''' tree node "/Type /Pages" is not counted. A file holding "/Type /Pages" once and "/Type/Page"
    ''' three times gives 3.
    ''' </summary>
    Private Shared Function PdfPageCount(sFile As String) As Integer
        Return Regex.Matches(File.ReadAllText(sFile, System.Text.Encoding.GetEncoding(28591)), "/Type\s*/Page(?![s\w])").Count
    End Function

    <Fact>
    Public Sub MailIsSentThroughTheSmtpServer()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Using smtp As New SmtpStandIn()
            Dim objMail As New clsMail(smtp.Host, smtp.Port, typConnection)

            Dim bSent As Boolean = objMail.SendMail("Invoice 42", "<p>Your invoice is attached.</p>", "accounts@example.com", "anna@example.com; ben@example.com", "carl@example.com")

            ' The failure message carries clsMail's captured exception text, so a failed send
            ' shows its cause instead of a bare False.
            Assert.True(bSent, If(objMail.ErrorException Is Nothing, "", objMail.ErrorException.ToString))
            ' WaitForMessage is asserted before MailFrom, Recipients and Data are read, so those
            ' checks look at a message that SmtpStandIn reports as received.
            Assert.True(smtp.WaitForMessage())
            Assert.Equal("accounts@example.com", smtp.MailFrom)
            Assert.Equal({"anna@example.com", "ben@example.com", "carl@example.com"}, smtp.Recipients.ToArray)
            Assert.Contains("Subject: Invoice 42", smtp.Data)
            Assert.Contains("text/html", smtp.Data)
        End Using
        ' This check runs after the Using block has disposed the SMTP server, so any error clsMail
        ' reported through chlHandler during the exchange still fails the test.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MailToAnUnreachableServerAnswersFalseWithTheReason()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim iClosedPort As Integer
        ' The server is opened only to learn a port and is disposed at once, so this test's
        ' listener is gone when clsMail connects to that port on 127.0.0.1.
        Using smtp As New SmtpStandIn(1)
            iClosedPort = smtp.Port
        End Using
        Dim objMail As New clsMail("127.0.0.1", iClosedPort, typConnection)

        ' A failed connection comes back as a False result, with the exception kept on
        ' ErrorException rather than thrown out of SendMail.
        Assert.False(objMail.SendMail("Hello", "Body", "a@example.com", "b@example.com"))
        Assert.NotNull(objMail.ErrorException)
    End Sub

    <Fact>
    Public Sub StoredPrintFormatIsPrintedToPdfWithItsData()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Twelve rows share the Param key PRINT_TEST, with codes P1 to P12; the values go in as
        ' parameters through the Hashtable.
        For i = 1 To 12
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('PRINT_TEST', @Code, @Desc)",
                                                           New Hashtable From {{"@Code", "P" & i}, {"@Desc", "Product " & i}}))
        Next
        ' 50 mm of body at 10 mm a row holds 5 rows a page, so 12 rows take 3 pages.
        Dim typFormat As New cls_PrintingFormat With {
            .Name = "PRODUCT_LIST",
            .Report = "<REPORT WIDTH=""210"" HEIGHT=""297""><HEADER HEIGHT=""20""><LABEL X=""10"" Y=""5"" WIDTH=""100"" HEIGHT=""6"">Printed by %UserName%</LABEL></HEADER>" &
                      "<BODY HEIGHT=""50"" REPEAT=""TRUE"" REPEAT-ROW-HEIGHT=""10""><DATA X=""10"" WIDTH=""50"" HEIGHT=""6"">Code</DATA></BODY><FOOTER HEIGHT=""10""/></REPORT>",
            .SQL_Statement = "<|START|=Table>SELECT [Code] FROM [Param] WHERE [Param] = %ParamName% ORDER BY [ID]<|END|>",
            .LastUpdated = Now}
        ' The format is stored under its Name, which PrintToPDF uses to find it. Its SQL orders by
        ' ID, so the rows print P1 to P12 in insertion order.
        Assert.True(clsPrintingFormat.InsertPrintingFormat(typFormat, typConnection))
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "CommunicationTests-" & Guid.NewGuid().ToString("N") & ".pdf")

        ' The %ParamName% token stands bare in the stored SQL, so the value passed for it carries
        ' its own quotes. Once substituted, the filter reads [Param] = 'PRINT_TEST'.
        Dim bPrinted As Boolean = clsPrinting.PrintToPDF(sFile, "PRODUCT_LIST", typConnection, New Hashtable From {{"%ParamName%", "'PRINT_TEST'"}})

        Assert.True(bPrinted)
        Assert.Equal(3, PdfPageCount(sFile))
        ' An empty history shows that the twelve-row print reported no error on top of producing
        ' the file.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub AStoredPrintFormatThatCannotBeWrittenToPdfAnswersFalse()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' This layout has only a header label and an empty SQL_Statement, so it prints without a
        ' query; the failure below can only come from writing the file.
        Dim typFormat As New cls_PrintingFormat With {.Name = "NOTICE", .Report = "<REPORT WIDTH=""210"" HEIGHT=""297""><HEADER HEIGHT=""20""><LABEL X=""10"" Y=""5"" WIDTH=""100"" HEIGHT=""6"">Notice</LABEL></HEADER></REPORT>", .SQL_Statement = "", .LastUpdated = Now}
        Assert.True(clsPrintingFormat.InsertPrintingFormat(typFormat, typConnection))
        ' A folder already has the PDF's name, so the PDF cannot be written.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "CommunicationTests-" & Guid.NewGuid().ToString("N") & ".pdf")
        Directory.CreateDirectory(sFile)

        ' When the target path is a folder, PrintToPDF answers False instead of throwing. It
        ' reports the failure through chlHandler with its own method name in the text.
        Assert.False(clsPrinting.PrintToPDF(sFile, "NOTICE", typConnection))
        Assert.Contains("PrintToPDF", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFile)
    End Sub

    <Fact>
    Public Sub APrintLayoutsTextIsKeptPerLanguage()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typFormat As New cls_PrintingFormat With {.Name = "PICK_SLIP", .Report = "<REPORT>Pick slip</REPORT>", .SQL_Statement = "", .LastUpdated = Now}
        ' PICK_SLIP is inserted before the language is switched, so its text is what language 1
        ' reads back at the end.
        Assert.True(clsPrintingFormat.InsertPrintingFormat(typFormat, typConnection))
        ' The system works in several languages.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 'Languages', 1)"))
        ' Reset is called after the insert and before any update, so later reads of
        ' SYS_PREFERENCES include the new LANGCOMBO row with FlagField1 set.
        clsParamVar.Reset(typConnection, "SYS_PREFERENCES")
        ' The layout is opened again for editing, by its name.
        typFormat = clsPrintingFormat.GetPrintingFormat(" WHERE [Name] = 'PICK_SLIP'", typConnection)

        ' Edited twice in a second language: its text is kept apart, once, and the base text stays.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        typFormat.Report = "<REPORT>Kommissionierschein</REPORT>"
        Assert.True(clsPrintingFormat.UpdatePrintingFormat(typFormat, typConnection))
        typFormat.Report = "<REPORT>Packliste</REPORT>"
        Assert.True(clsPrintingFormat.UpdatePrintingFormat(typFormat, typConnection))

        ' Reading by ID while language 2 is current returns the second edit, so GetPrintingFormat
        ' serves the language row for the current language.
        Assert.Equal("<REPORT>Packliste</REPORT>", clsPrintingFormat.GetPrintingFormat(typFormat.ID, typConnection).Report)
        ' After two updates there is still one PrintingFormat_ML row: the second update rewrote
        ' the row the first one created.
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [PrintingFormat_ML]").Rows.Count)
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        ' Back on language 1, the same ID reads the text given at insert, untouched by both
        ' updates.
        Assert.Equal("<REPORT>Pick slip</REPORT>", clsPrintingFormat.GetPrintingFormat(typFormat.ID, typConnection).Report)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DocumentTemplateIsSavedFoundByCodeAndValidated()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Active is not set here, yet the read-back below expects Yes, so the insert or the read
        ' supplies that value.
        Dim typTemplate As New cls_DocumentTemplate With {.Template_Code = "OVERDUE", .Template_Name = "Overdue reminder",
                                                          .Subject = "Your account is overdue", .Sender = "accounts@example.com"}

        Assert.True(clsDocumentTemplate.InsertDocumentTemplate(typTemplate, typConnection))
        ' The filter is passed as SQL text, including its leading space and the WHERE keyword.
        Dim typRead As cls_DocumentTemplate = clsDocumentTemplate.GetDocumentTemplate(" WHERE [Template_Code] = 'OVERDUE'", typConnection)

        ' An ID above zero shows a row was found; a miss gives ID 0, as the test for a template
        ' without a code shows.
        Assert.True(typRead.ID > 0)
        Assert.Equal("Overdue reminder", typRead.Template_Name)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.Active)
        ' With no ID to leave out, any template holding the code counts, including the one just
        ' saved.
        Assert.True(clsDocumentTemplate.IsExist_DocumentTemplate(typConnection, "OVERDUE"))
        ' A template does not clash with itself.
        Assert.False(clsDocumentTemplate.IsExist_DocumentTemplate(typConnection, "OVERDUE", typRead.ID))
        ' ValidateDocumentTemplate passes for a template read back whole and leaves no message in
        ' the history.
        Assert.True(clsDocumentTemplate.ValidateDocumentTemplate(typRead, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ALookupBoxFindsADocumentTemplateByItsCode()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typTemplate As New cls_DocumentTemplate With {.Template_Code = "OVERDUE", .Template_Name = "Overdue reminder"}
        Assert.True(clsDocumentTemplate.InsertDocumentTemplate(typTemplate, typConnection))
        ' GetDetails works through its ByRef arguments: lID starts at 0 and sCode holds the code
        ' to look for. On success it fills lID and sName from the matching template.
        Dim lID As Long = 0
        Dim sCode As String = "OVERDUE"
        Dim sName As String = ""

        ' The search field Code tells GetDetails to match on sCode. It is called on a new instance
        ' and given only chlHandler, not the connection vars.
        Assert.True(New clsDocumentTemplate().GetDetails(lID, sCode, sName, "", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler))

        ' The ID filled in must equal the one GetDocumentTemplate finds for the same code.
        Assert.Equal(clsDocumentTemplate.GetDocumentTemplate(" WHERE [Template_Code] = 'OVERDUE'", typConnection).ID, lID)
        Assert.Equal("Overdue reminder", sName)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DocumentTemplateWithoutACodeIsNotSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' A template with a name but no Template_Code is refused, and the message left in the
        ' history names the missing field.
        Assert.False(clsDocumentTemplate.InsertDocumentTemplate(New cls_DocumentTemplate With {.Template_Name = "No code"}, typConnection))

        Assert.Contains("Template_Code", typConnection.chlHandler.GetMessageHistory())
        ' A query that finds no row still returns an object, with ID 0, which confirms that
        ' nothing was written.
        Assert.Equal(0L, clsDocumentTemplate.GetDocumentTemplate(" WHERE [Template_Name] = 'No code'", typConnection).ID)
    End Sub

    <Fact>
    Public Sub EmailTemplateIsSavedAndReadWithItsReceiverType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' A CRM_REFERENCE_TYPE row for debtors is added with the enum value in NumField1;
        ' db.Identity then gives its new ID.
        Assert.True(db.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CRM_REFERENCE_TYPE', 'DEBTOR', 'Debtor', @Enum)", New Hashtable From {{"@Enum", CInt(ReferenceType.DEBTOR)}}))
        Dim lDebtorTypeID As Long = db.Identity
        ' The shipped EXPORT_MAILING_TYPE row whose NumField1 holds the Invoice value gets the
        ' debtor ID in NumField3. This links the invoice mailing type to its receiver type.
        Assert.True(db.ExecSQL("UPDATE [Param] SET [NumField3] = @Receiver WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @Enum",
                               New Hashtable From {{"@Enum", CInt(EnumEmailAndExportType.Invoice)}, {"@Receiver", lDebtorTypeID}}))
        ' GetID finds that same row by its NumField1 value and returns its ID, which the template
        ' stores as TemplateForID.
        Dim lInvoiceTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "Invoice mail", .TemplateForID = lInvoiceTypeID, .Sender = "accounts@example.com",
                                                               .Subject = "Invoice <<INVOICENO>>", .Active = 1, .Filename = "Invoice <<INVOICENO>>", .DefaultPath = ""}

        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        ' The template is read back by the ID that InsertEmailTemplate set on typTemplate, with
        ' its receiver fields resolved through TemplateForID.
        Dim typRead As cls_EmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate(typTemplate.ID, typConnection)

        Assert.True(typTemplate.ID > 0)
        Assert.Equal("Invoice <<INVOICENO>>", typRead.Subject)
        ' _ReceiverReferenceTypeID is the debtor row's ID and _ReceiverReferenceTypeeNum is its
        ' NumField1 value; both are reached through the mailing type linked above.
        Assert.Equal(lDebtorTypeID, typRead._ReceiverReferenceTypeID)
        Assert.Equal(CInt(ReferenceType.DEBTOR), typRead._ReceiverReferenceTypeeNum)
        ' No sender reference type was linked, so that field reads 0.
        Assert.Equal(0L, typRead._SenderReferenceTypeID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub InvoiceMailIsQueuedAsANumberedHeaderWithOneLine()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' These four IDs belong to shipped Param rows, each found by the enum value it keeps in
        ' NumField1; the queued rows must carry these IDs.
        Dim lRunTypeID = clsParamVar.GetID(typConnection, "EMAILLOG_RUN_TYPE", EnumEmailLogRunType.Invoice, ManageParameters.ReturnTypes.NumField1)
        Dim lPendingID = clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", EnumEmailLogStatus.Pending, ManageParameters.ReturnTypes.NumField1)
        Dim lCreatedID = clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Created, ManageParameters.ReturnTypes.NumField1)
        Dim lDetailTypeID = clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_RUN_TYPE", EnumEmailLogDetailRunType.Invoice, ManageParameters.ReturnTypes.NumField1)

        ' Each of the two calls, for reference IDs 42 and 43, uses the invoice run type for its
        ' header and the invoice detail type for its line.
        Assert.True(clsEmailLog.CreateEmailLog(EnumEmailLogRunType.Invoice, 42, typConnection, EnumEmailLogDetailRunType.Invoice, "INV-42", 3))
        Assert.True(clsEmailLog.CreateEmailLog(EnumEmailLogRunType.Invoice, 43, typConnection, EnumEmailLogDetailRunType.Invoice, "INV-43", 3))

        Dim tblHeaders As DataTable = db.GetDataSet("SELECT [ID], [RunningNo], [RunningTypeID], [StatusID] FROM [EmailLogHeader] ORDER BY [ID]").Tables(0)
        Dim tblLines As DataTable = db.GetDataSet("SELECT [HeaderID], [RefID], [RefNo], [TypeID], [StatusID], [NumField1] FROM [EmailLogLines] ORDER BY [ID]").Tables(0)
        ' Each call makes its own header, numbered in order: the first is EL0001 and the second
        ' EL0002.
        Assert.Equal({"EL0001", "EL0002"}, tblHeaders.Rows.Cast(Of DataRow).Select(Function(r) r("RunningNo").ToString).ToArray)
        Assert.Equal(lRunTypeID, CLng(tblHeaders.Rows(0)("RunningTypeID")))
        Assert.Equal(lPendingID, CLng(tblHeaders.Rows(0)("StatusID")))
        Assert.Equal(2, tblLines.Rows.Count)
        ' The second line points at the second header, so each call adds one header with one line
        ' under it.
        Assert.Equal(CLng(tblHeaders.Rows(1)("ID")), CLng(tblLines.Rows(1)("HeaderID")))
        Assert.Equal("INV-43", tblLines.Rows(1)("RefNo").ToString)
        Assert.Equal(lCreatedID, CLng(tblLines.Rows(1)("StatusID")))
        ' The line's type maps back to its run type, as CreateEmail chooses the mail builder by it.
        Assert.Equal(lDetailTypeID, CLng(tblLines.Rows(1)("TypeID")))
        ' GetEnum maps the line's TypeID back to the detail run type enum through the same Param
        ' row that GetID found.
        Assert.Equal(EnumEmailLogDetailRunType.Invoice, clsEmailLogDetailRunTypeVar.GetEnum(CLng(tblLines.Rows(1)("TypeID")), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MailOfARunTypeWithoutItsParameterIsNotQueued()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()

        ' The schema ships a row for every member, so the run type is one no member has.
        Assert.False(clsEmailLog.CreateEmailLog(CType(99, EnumEmailLogRunType), 42, typConnection, EnumEmailLogDetailRunType.Invoice, "INV-42"))

        ' The refused call leaves no header row behind.
        Assert.Equal(0, typConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [EmailLogHeader]").Tables(0).Rows.Count)
    End Sub

    ''' <summary>
    ''' An IMS product import template: on the shipped destination type row and the shipped product code and short
    ''' description column types, with the two template fields that map the file columns Code and Name to them.
    ''' </summary>
    Friend Shared Function AddProductImportTemplate(typConnection As clsConnectionVars) As Long
        ' The destination row is found by its value in NumField9, while the two column types below
        ' are found by NumField1.
        Dim lDestinationID = clsParamVar.GetID(typConnection, "IMPORT_GENERAL_DESTINATION_TYPE", clsImport.enumImportGenDestinationType.IMS_Product, ManageParameters.ReturnTypes.NumField9)
        Dim lCodeTypeID = clsParamVar.GetID(typConnection, "IMPORT_TEMPLATE_COLUMN_TYPE", clsImport.enumImportTemplateColumnType.ProductCode, ManageParameters.ReturnTypes.NumField1)
        Dim lDescTypeID = clsParamVar.GetID(typConnection, "IMPORT_TEMPLATE_COLUMN_TYPE", clsImport.enumImportTemplateColumnType.ProductShortDesc, ManageParameters.ReturnTypes.NumField1)
        ' The template name row keeps the destination ID in NumField1. db.Identity then gives the
        ' template ID that the field rows and the caller use.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('IMPORT_TEMPLATE_NAMES', 'PRODUCTS', 'Products', @Destination)", New Hashtable From {{"@Destination", lDestinationID}}))
        Dim lTemplateID As Long = typConnection.dbcConnector.Identity
        For Each kvp In {New KeyValuePair(Of String, Long)("Code", lCodeTypeID), New KeyValuePair(Of String, Long)("Name", lDescTypeID)}
            ' Each field row holds the upper-cased Code (CODE or NAME), the file's column heading
            ' as written in TextField1, the template ID in NumField1 and the column type ID in
            ' NumField3. FlagField2 is set to 1.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [NumField1], [NumField3], [FlagField2]) VALUES ('IMPORT_TEMPLATE_FIELDS', @Code, @Code, @Column, @Template, @Type, 1)",
                                                           New Hashtable From {{"@Code", kvp.Key.ToUpper}, {"@Column", kvp.Key}, {"@Template", lTemplateID}, {"@Type", kvp.Value}}))
        Next
        ' The caller sets this ID on clsImport.TemplateID before loading a file.
        Return lTemplateID
    End Function

    <Fact>
    Public Sub ProductsAreImportedFromACsvFileThroughATemplate()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTemplateID = AddProductImportTemplate(typConnection)
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "CommunicationTests-" & Guid.NewGuid().ToString("N") & ".csv")
        ' The second data row quotes its name because the name contains a comma; the read-back
        ' below expects "Nut, 10 mm" to arrive whole in ShortDescription.
        File.WriteAllText(sFile, "Code,Name" & vbCrLf & "BOLT10,Bolt 10 mm" & vbCrLf & "NUT10,""Nut, 10 mm""" & vbCrLf)

        Using objImport As New clsImport(clsImport.enumImportGenDestinationType.IMS_Product, typConnection)
            objImport.TemplateID = lTemplateID
            ' The file is loaded first. DisplayInGrid then fills a new grid, whose MainView, cast
            ' to XtraDBGridView, is handed to ProcessImportedTable. The counts and CanSave are
            ' read only after that.
            Assert.True(objImport.LoadInputFile(sFile))
            Dim grdImported As New ICSGrid.XtraDBGrid
            objImport.DisplayInGrid(grdImported)
            Assert.True(objImport.ProcessImportedTable(CType(grdImported.MainView, ICSGrid.XtraDBGridView)))
            Assert.Equal(2L, objImport.ImportValidRows)
            Assert.True(objImport.CanSave)
            ' The save writes both products; the query afterwards orders by Code, giving BOLT10
            ' then NUT10.
            Assert.True(objImport.SaveImportedTable(True))
        End Using

        Dim tblProducts As DataTable = typConnection.dbcConnector.GetDataSet("SELECT [Code], [ShortDescription] FROM [Product] ORDER BY [Code]").Tables(0)
        Assert.Equal({"BOLT10", "NUT10"}, tblProducts.Rows.Cast(Of DataRow).Select(Function(r) r("Code").ToString).ToArray)
        Assert.Equal("Nut, 10 mm", tblProducts.Rows(1)("ShortDescription").ToString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub ImportWithARowMissingItsRequiredCodeCannotBeSaved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTemplateID = AddProductImportTemplate(typConnection)
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "CommunicationTests-" & Guid.NewGuid().ToString("N") & ".csv")
        ' The last row has an empty Code and only a name.
        File.WriteAllText(sFile, "Code,Name" & vbCrLf & "BOLT10,Bolt 10 mm" & vbCrLf & ",Washer" & vbCrLf)

        Using objImport As New clsImport(clsImport.enumImportGenDestinationType.IMS_Product, typConnection)
            objImport.TemplateID = lTemplateID
            Assert.True(objImport.LoadInputFile(sFile))
            Dim grdImported As New ICSGrid.XtraDBGrid
            objImport.DisplayInGrid(grdImported)
            objImport.ProcessImportedTable(CType(grdImported.MainView, ICSGrid.XtraDBGridView))

            ' The blank-code row is skipped, and that one skipped row is enough to make CanSave
            ' False, even with a valid row beside it.
            Assert.Equal(1L, objImport.ImportValidRows)
            Assert.Equal(1L, objImport.ImportSkippedRows)
            Assert.False(objImport.CanSave)
        End Using
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub ProductWhoseAlternateUnitColumnsAreLeftEmptyIsValid()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTemplateID = AddProductImportTemplate(typConnection)
        ' Two alternate unit columns in the template (column types of the site's own), left empty in the file.
        For Each kvp In {New KeyValuePair(Of String, Long)("Alt Unit 1", clsImport.enumImportTemplateColumnType.ALT1_UOMCode), New KeyValuePair(Of String, Long)("Alt Unit 2", clsImport.enumImportTemplateColumnType.ALT2_UOMCode)}
            ' TestDatabase.AddParam adds a column type row with the code ALTUNIT1 or ALTUNIT2 and
            ' the enum value, and returns the row's ID.
            Dim lTypeID As Long = TestDatabase.AddParam(typConnection, "IMPORT_TEMPLATE_COLUMN_TYPE", kvp.Key.Replace(" ", "").ToUpper, kvp.Value)
            ' Unlike the Code and Name field rows, these rows leave FlagField2 unset.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [NumField1], [NumField3]) VALUES ('IMPORT_TEMPLATE_FIELDS', @Code, @Column, @Column, @Template, @Type)",
                                                           New Hashtable From {{"@Code", kvp.Key.Replace(" ", "").ToUpper}, {"@Column", kvp.Key}, {"@Template", lTemplateID}, {"@Type", lTypeID}}))
        Next
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "CommunicationTests-" & Guid.NewGuid().ToString("N") & ".csv")
        ' The two trailing commas give both alternate unit columns an empty cell.
        File.WriteAllText(sFile, "Code,Name,Alt Unit 1,Alt Unit 2" & vbCrLf & "BOLT10,Bolt 10 mm,," & vbCrLf)

        Using objImport As New clsImport(clsImport.enumImportGenDestinationType.IMS_Product, typConnection)
            objImport.TemplateID = lTemplateID
            Assert.True(objImport.LoadInputFile(sFile))
            Dim grdImported As New ICSGrid.XtraDBGrid
            objImport.DisplayInGrid(grdImported)
            Assert.True(objImport.ProcessImportedTable(CType(grdImported.MainView, ICSGrid.XtraDBGridView)))
            ' The row still counts as valid with both of those cells empty.
            Assert.Equal(1L, objImport.ImportValidRows)
        End Using
        File.Delete(sFile)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ImportFileWithAMalformedLineSkipsThatLineAndNamesIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTemplateID = AddProductImportTemplate(typConnection)
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "CommunicationTests-" & Guid.NewGuid().ToString("N") & ".csv")
        ' In the first data row a quote closes the name after "Bolt 10" and more text follows
        ' before the line ends, so that line cannot be parsed as CSV.
        File.WriteAllText(sFile, "Code,Name" & vbCrLf & "BOLT10,""Bolt 10"" mm""" & vbCrLf & "NUT10,Nut 10 mm" & vbCrLf)

        Using objImport As New clsImport(clsImport.enumImportGenDestinationType.IMS_Product, typConnection)
            objImport.TemplateID = lTemplateID
            ' LoadInputFile still answers True: the bad line is dropped and the rest of the file
            ' loads.
            Assert.True(objImport.LoadInputFile(sFile))
            Assert.Equal({"NUT10"}, objImport.ImportedTable.Rows.Cast(Of DataRow).Select(Function(r) r("Code").ToString).ToArray)
        End Using
        File.Delete(sFile)
        ' The user is told which line was left out.
        Assert.Contains("Line 2 is invalid", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ImportFileWithABlankCellInATemplatesNumberColumnLoadsAgain()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lTemplateID = AddProductImportTemplate(typConnection)
        ' A third template field, Weight, whose order row makes its column a number.
        Dim lUnknownTypeID = clsParamVar.GetID(typConnection, "IMPORT_TEMPLATE_COLUMN_TYPE", clsImport.enumImportTemplateColumnType.Unknown, ManageParameters.ReturnTypes.NumField1)
        ' The DATA_TYPE row for Number goes into the order row's NumField2.
        Dim lNumberID = clsParamVar.GetID(typConnection, "DATA_TYPE", enumDataType.Number, ManageParameters.ReturnTypes.NumField1)
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [NumField1], [NumField3]) VALUES ('IMPORT_TEMPLATE_FIELDS', 'WEIGHT', 'Weight', 'Weight', @Template, @Type)", New Hashtable From {{"@Template", lTemplateID}, {"@Type", lUnknownTypeID}}))
        ' The order row links to the template through NumField1 and repeats the field's code,
        ' WEIGHT, in TextField1.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [NumField1], [NumField2], [NumField10]) VALUES ('IMPORT_TEMPLATE_ORDER', 'WEIGHT', 'Weight', 'WEIGHT', @Template, @Number, 3)", New Hashtable From {{"@Template", lTemplateID}, {"@Number", lNumberID}}))
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "CommunicationTests-" & Guid.NewGuid().ToString("N") & ".csv")
        ' The second data row leaves Weight blank.
        File.WriteAllText(sFile, "Code,Name,Weight" & vbCrLf & "BOLT10,Bolt 10 mm,0.5" & vbCrLf & "NUT10,Nut 10 mm," & vbCrLf)

        Using objImport As New clsImport(clsImport.enumImportGenDestinationType.IMS_Product, typConnection)
            objImport.TemplateID = lTemplateID
            Assert.True(objImport.LoadInputFile(sFile))
            Dim grdImported As New ICSGrid.XtraDBGrid
            objImport.DisplayInGrid(grdImported)
            objImport.ProcessImportedTable(CType(grdImported.MainView, ICSGrid.XtraDBGridView))
            ' The file loaded again, now through the template that processing loaded.
            Assert.True(objImport.LoadInputFile(sFile))
            ' On the second load the Weight column is typed Double, and the blank cell reads back
            ' as an empty string instead of failing the conversion.
            Assert.Equal(GetType(Double), objImport.ImportedTable.Columns("Weight").DataType)
            Assert.Equal({"0.5", ""}, objImport.ImportedTable.Rows.Cast(Of DataRow).Select(Function(r) r("Weight").ToString).ToArray)
        End Using
        File.Delete(sFile)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
