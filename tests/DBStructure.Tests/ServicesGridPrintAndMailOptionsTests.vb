''' <summary>
''' The services' jobs on the stand-in database: grid printing's result,
''' document mail options and the records their screens save.
''' </summary>
Public Class ServicesGridPrintAndMailOptionsTests

    ''' <summary>A grid of one visible column, Code, holding one product code.</summary>
    Private Shared Function ProductCodeGrid() As ICSGrid.XtraDBGrid
        Dim grdList As New ICSGrid.XtraDBGrid
        ' The Code column is added as a visible column with a width of 120. The one-row DataView
        ' set below supplies its value, P7.
        CType(grdList.MainView, ICSGrid.XtraDBGridView).Columns.AddVisible("Code").Width = 120
        Dim tblList As New DataTable("List")
        tblList.Columns.Add("Code")
        tblList.Rows.Add("P7")
        grdList.DataSource = New DataView(tblList)
        Return grdList
    End Function

    ''' <summary>A grid printed through the report tool (bUseDevExpress) answers True once its preview has been shown, as the listing path does.</summary>
    <Fact>
    Public Sub AGridPrintedThroughTheReportToolReportsSuccessAfterItsPreview()
        ' The print tests' helper connects as a super user before printing.
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim grdList As ICSGrid.XtraDBGrid = ProductCodeGrid()

        Dim iPreviews As Integer
        Dim bPrinted As Boolean
        ' PreviewMarkups runs the call and counts in iPreviews each preview it shows.
        ' bUseDevExpress:=True sends the print down the report-tool path.
        ServicesPrintTests.PreviewMarkups(Sub() bPrinted = New clsPrintObject().PrintXtraGrid(New Windows.Forms.Form With {.Text = "Products (1)"}, grdList, ICS_Enums.enumPaperLayoutType.PL_Landscape, typConnection, "", bUseDevExpress:=True), iPreviews)

        Assert.True(bPrinted)
        ' A result of True with exactly one preview means the grid's listing was shown once and
        ' then reported as printed.
        Assert.Equal(1, iPreviews)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The layout-only grid print (PrintXtraGridDevExpress) previews the grid's listing and answers True.</summary>
    <Fact>
    Public Sub AGridPrintedThroughItsLayoutOnlyCallIsPreviewed()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim grdList As ICSGrid.XtraDBGrid = ProductCodeGrid()

        Dim iPreviews As Integer
        Dim bPrinted As Boolean
        ' This layout-only call takes the same form, grid, layout and connection, plus one more
        ' text argument.
        ServicesPrintTests.PreviewMarkups(Sub() bPrinted = New clsPrintObject().PrintXtraGridDevExpress(New Windows.Forms.Form With {.Text = "Products"}, grdList, ICS_Enums.enumPaperLayoutType.PL_Landscape, typConnection, "Active only"), iPreviews)

        Assert.True(bPrinted)
        Assert.Equal(1, iPreviews)
        ' Nothing was captured in the preview's shared ErrorException while the listing was built.
        Assert.Null(Print_Preview.PrintPreview.ErrorException)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The purchase order's preview offers its mail from the order's template: the subject and file name carry the order
    ''' number, and with no supplier address of the template's type the creditor's default address receives it.
    ''' </summary>
    <Fact>
    Public Sub APurchaseOrdersPreviewOffersItsMailToTheSuppliersDefaultAddress()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' A GUID in "N" format gives each run its own template folder.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "ServicesGridPrintAndMailOptionsTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Dim lDirectoryTypeID As Long = clsParamVar.GetClass(typConnection, "DIRECTORY_TYPE", ManageParameters.ReturnTypes.Code, "EMAIL_TEMPLATE").ID
        ' The EMAIL_TEMPLATE directory type is pointed at the temp folder, where the template's
        ' body file is written below.
        Assert.True(clsDirectoryConfig.SaveDirectoryConfig(New cls_DirectoryConfig With {.DirectoryTypeID = lDirectoryTypeID, .DirectoryPath = sFolder}, typConnection))
        ' This sets Value to MAILMERGE_INVOICE on the EXPORT_MAILING_TYPE row whose NumField1 is
        ' the Invoice enum's integer.
        Assert.True(db.ExecSQL("UPDATE [Param] SET [Value] = 'MAILMERGE_INVOICE' WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @Enum", New Hashtable From {{"@Enum", CInt(EnumEmailAndExportType.Invoice)}}))
        ' The subject and file name carry the <<ORDERNO>> placeholder, so "Order <<ORDERNO>>"
        ' becomes "Order PO-12" and "PO_<<ORDERNO>>" becomes "PO_PO-12".
        Dim typTemplate As New cls_EmailDocumentTemplate With {.TemplateName = "Order", .Sender = "office@example.test", .Subject = "Order <<ORDERNO>>", .Active = 1, .Filename = "PO_<<ORDERNO>>", .DefaultPath = "",
            .TemplateForID = EmailJobsTests.MailingType(typConnection, EnumEmailAndExportType.PurchaseOrder, "MAILMERGE_PURCHASE_ORDER")}
        ' The insert fills typTemplate.ID, which names the template's body file.
        Assert.True(clsEmailDocumentTemplate.InsertEmailTemplate(typTemplate, typConnection))
        ' The body is read from "<template ID>.rtf" in the template folder. The test only checks
        ' that its plain text appears in the mail body.
        File.WriteAllText(Path.Combine(sFolder, typTemplate.ID & ".rtf"), "{\rtf1\ansi Please find the document attached.}")
        ' The creditor gets one address, and the test expects it to be used as the receiver.
        Dim lCreditorID As Long = EmailJobsTests.AddAccount(typConnection, ReferenceType.CREDITOR, "sales@supplies.test")
        Assert.True(db.ExecSQL("INSERT INTO [PurchaseOrder] ([OrderNo], [SupplierID]) VALUES ('PO-12', @Creditor)", New Hashtable From {{"@Creditor", lCreditorID}}))

        ' db.Identity gives the ID of the purchase order just inserted.
        Dim typOptions As Print_Preview.PrintingOptions = clsPrintingOption.GetPurchaseOrderPrintingOption(db.Identity, typConnection)

        ' Subject, receiver and export file name are checked together, so each shows the
        ' template's placeholder filled in or the creditor's address chosen.
        Assert.Equal({"Order PO-12", "sales@supplies.test", "PO_PO-12"}, {typOptions.Email.Subject, typOptions.Email.Receiver, typOptions.ExportOptions.Filename})
        Assert.Contains("Please find the document attached.", typOptions.Email.Body)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>A support note's line and follow-up entry, each added alone, are edited in place (the note's own save replaces them instead).</summary>
    <Fact>
    Public Sub ASupportNotesLineAndFollowUpAddedAloneAreEditedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Support note 5 gets an ACTUAL line. The test sets Extension itself: 2 hours at a rate of
        ' 100 gives 200, and after the edit 3 hours gives 300.
        Assert.True(clsSupportLine.InsertSupportLine(New cls_SupportLine With {.SupportNoteID = 5, .LineType = ICS_Enums.eSupportLineType.ACTUAL, .TransactionDate = #2026-03-02#, .LineDetail = "Install", .Hours = 2, .Rate = 100, .Extension = 200}, typConnection))
        ' A follow-up entry is added separately for the same note.
        Assert.True(clsSupportFollowUpHistory.InsertSupportFollowUpHistory(New cls_SupportFollowUpHistory With {.SupportNoteID = 5, .FollowUpDate = #2026-03-09#, .FollowUpDescription = "Call back"}, typConnection))

        ' The note's ACTUAL lines are fetched and turned into one line object that carries the ID
        ' used by the update.
        Dim typLine As cls_SupportLine = clsSupportLine.Populate_SupportLine(clsSupportLine.GetSupportLines(5, ICS_Enums.eSupportLineType.ACTUAL, typConnection), ICS_Enums.eSupportLineType.ACTUAL, typConnection)
        typLine.Hours = 3
        typLine.Extension = 300
        Assert.True(clsSupportLine.UpdateSupportLine(typLine, typConnection))
        ' The follow-up is fetched and populated in the same way, so its update is keyed on the
        ' stored ID.
        Dim typFollowUp As cls_SupportFollowUpHistory = clsSupportFollowUpHistory.Populate_SupportFollowUpHistory(clsSupportFollowUpHistory.GetSupportFollowUpHistory(5, typConnection), typConnection)
        typFollowUp.FollowUpDate = #2026-03-16#
        Assert.True(clsSupportFollowUpHistory.UpdateSupportFollowUpHistory(typFollowUp, typConnection))

        Dim typLineRead As cls_SupportLine = clsSupportLine.Populate_SupportLine(clsSupportLine.GetSupportLines(5, ICS_Enums.eSupportLineType.ACTUAL, typConnection), ICS_Enums.eSupportLineType.ACTUAL, typConnection)
        Assert.Equal({"Install", "3", "300"}, {typLineRead.LineDetail, CStr(typLineRead.Hours), CStr(typLineRead.Extension)})
        Dim tblFollowUps As DataTable = clsSupportFollowUpHistory.GetSupportFollowUpHistory(5, typConnection).Tables(0)
        ' There is still one follow-up row, so the update edited the entry rather than adding
        ' another.
        Assert.Equal(1, tblFollowUps.Rows.Count)
        ' Both dates are compared as strings so the stored value's type and kind do not matter.
        Assert.Equal({#2026-03-16#.ToString, "Call back"}, {CDate(tblFollowUps.Rows(0)("FollowUpDate")).ToString, tblFollowUps.Rows(0)("FollowUpDescription").ToString})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>An import task's exception added alone is edited in place.</summary>
    <Fact>
    Public Sub ATasksExceptionAddedAloneIsEditedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsTaskException.InsertTaskException(New cls_TaskException With {.TaskHeaderID = 8, .FileLineNo = 12, .Exception = "Unknown product"}, typConnection))

        ' One overload takes a WHERE clause and, below, another takes the ID. Both return a single
        ' exception object.
        Dim typException As cls_TaskException = clsTaskException.GetTaskException(" WHERE [TaskHeaderID] = 8", typConnection)
        typException.Exception = "Unknown product P7"
        Assert.True(clsTaskException.UpdateTaskException(typException, typConnection))

        Dim typRead As cls_TaskException = clsTaskException.GetTaskException(typException.ID, typConnection)
        ' The file line number is unchanged and only the exception text was edited.
        Assert.Equal({"12", "Unknown product P7"}, {CStr(typRead.FileLineNo), typRead.Exception})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A task schedule's day and time added alone is edited in place.</summary>
    <Fact>
    Public Sub AScheduleDayTimeAddedAloneIsEditedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Schedule 4 gets a line for day 15, Monday, from 08:00 to 09:00.
        Assert.True(clsTaskScheduleDayTime.InsertTaskScheduleDayTime(New cls_TaskScheduleDayTime With {.TaskScheduleID = 4, .SchedDay = 15, .DayOfWeek = DayOfWeek.Monday, .TimeFrom = "08:00", .TimeTo = "09:00"}, typConnection))

        ' The line is found through the schedule ID, and its TimeTo is moved to 10:30.
        Dim typDayTime As cls_TaskScheduleDayTime = clsTaskScheduleDayTime.GetTaskScheduleDayTime(" WHERE [TaskScheduleID] = 4", typConnection)
        typDayTime.TimeTo = "10:30"
        Assert.True(clsTaskScheduleDayTime.UpdateTaskScheduleDayTime(typDayTime, typConnection))

        Dim typRead As cls_TaskScheduleDayTime = clsTaskScheduleDayTime.GetTaskScheduleDayTime(typDayTime.ID, typConnection)
        ' The day and the start time are unchanged, and only the end time changed.
        Assert.Equal({"15", "08:00", "10:30"}, {CStr(typRead.SchedDay), typRead.TimeFrom, typRead.TimeTo})
        Assert.Equal(DayOfWeek.Monday, typRead.DayOfWeek)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A schedule's day and time line deleted alone goes, and the schedule's other line stays.</summary>
    <Fact>
    Public Sub AScheduleDayTimeLineDeletedAloneLeavesTheOtherLines()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Schedule 4 gets two lines, one for day 15 and one for day 28.
        For Each iDay As Integer In {15, 28}
            Assert.True(clsTaskScheduleDayTime.InsertTaskScheduleDayTime(New cls_TaskScheduleDayTime With {.TaskScheduleID = 4, .SchedDay = iDay, .TimeFrom = "08:00"}, typConnection))
        Next

        ' The day 15 line is picked out by its SchedDay.
        Dim typDayTime As cls_TaskScheduleDayTime = clsTaskScheduleDayTime.GetTaskScheduleDayTime(" WHERE [SchedDay] = 15", typConnection)
        ' The delete SQL is built for that one line and run directly, not through a save of the
        ' whole schedule.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsTaskScheduleDayTime.GetSQL_Delete_TaskScheduleDayTime(typDayTime, typConnection)))

        ' Only the day 28 line is left for schedule 4.
        Assert.Equal({28}, clsTaskScheduleDayTime.GetTaskScheduleDayTime_Lines(4, typConnection).Select(Function(x) CInt(x.SchedDay)).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A product's reporting group link added alone is read, moved to another group and removed.</summary>
    <Fact>
    Public Sub AProductsReportingGroupLinkAddedAloneIsMovedAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two reporting group parameters, RETAIL and TRADE, are added so the link can move from
        ' one to the other.
        Dim lRetailID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_REPORTING_GROUP", "RETAIL", 0)
        Dim lTradeID As Long = TestDatabase.AddParam(typConnection, "PRODUCT_REPORTING_GROUP", "TRADE", 0)
        Assert.True(clsProdReportGroup.InsertProdReportGroup(New cls_ProdReportGroup With {.ProductID = 31, .GroupID = lRetailID}, typConnection))

        ' The link is found by product 31 and starts out on RETAIL.
        Dim typLink As cls_ProdReportGroup = clsProdReportGroup.GetProdReportGroup(" WHERE [ProductID] = 31", typConnection)
        Assert.Equal(lRetailID, typLink.GroupID)
        typLink.GroupID = lTradeID
        Assert.True(clsProdReportGroup.UpdateProdReportGroup(typLink, typConnection))
        ' GetProductGroups returns a view with each group's code. Reading TRADE there shows the
        ' update moved the link.
        Assert.Equal({"TRADE"}, clsProdReportGroup.GetProductGroups(31, typConnection).ToTable.Rows.Cast(Of DataRow).Select(Function(r) r("GroupCode").ToString).ToArray)

        Assert.True(clsProdReportGroup.DeleteProdReportGroup(typLink.ID, typConnection))
        ' The view is empty once the link is deleted by its ID.
        Assert.Equal(0, clsProdReportGroup.GetProductGroups(31, typConnection).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A reprint audit entry added alone is found as the document's latest reprint and its count edited in place.</summary>
    <Fact>
    Public Sub AReprintAuditEntryAddedAloneIsFoundForItsDocumentAndEditedInPlace()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The entry is added for reference 44 with a manual reason, two user IDs and a print count
        ' of 1.
        Assert.True(clsRePrintAuditLog.InsertRePrintAuditLog(New cls_RePrintAuditLog With {.ReportItem = enumICSFormsReportItem.Consignment, .ReferenceID = 44, .ManualReason = "Torn", .UserID = 2, .AuthorisationUserID = 3, .PrintCount = 1}, typConnection))

        ' The entry is found by report item and reference, and the update below is keyed on the ID
        ' this read returns.
        Dim typEntry As cls_RePrintAuditLog = clsRePrintAuditLog.GetRePrintAuditLog(enumICSFormsReportItem.Consignment, 44, typConnection)
        typEntry.PrintCount = 2
        Assert.True(clsRePrintAuditLog.UpdateRePrintAuditLog(typEntry, typConnection))

        ' The ID overload reads the same entry back after the count was changed to 2.
        Dim typRead As cls_RePrintAuditLog = clsRePrintAuditLog.GetRePrintAuditLog(typEntry.ID, typConnection)
        Assert.Equal({"Torn", "2", "3"}, {typRead.ManualReason, CStr(typRead.PrintCount), CStr(typRead.AuthorisationUserID)})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A sample file read for its layout (FileToDatasetAndXSD, schema only): its rows and the schema of its columns, with the file listed as converted.</summary>
    <Fact>
    Public Sub ASampleCsvFileIsReadWithTheSchemaOfItsColumns()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A trailing separator is added because file paths are built below by joining strings.
        Dim sIncoming As String = Path.Combine(Path.GetTempPath(), "DataMapSample-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sIncoming)
        ' The header row gives the column names, followed by two data rows.
        File.WriteAllLines(sIncoming & "orders.csv", {"OrderNo,Customer,Qty", "SO1,ACME,2", "SO2,BOLT,1"})
        Dim lstAdded As New List(Of clsResult), lstErrors As New List(Of clsResult)
        Dim sSchema As String = ""

        ' sSchema receives the schema text, while lstAdded and lstErrors collect the conversion's
        ' messages.
        Dim dsSample As DataSet = New cls_DataMap().FileToDatasetAndXSD(typConnection, New FileInfo(sIncoming & "orders.csv"), Nothing, True, "", "", sIncoming, "", lstAdded, lstErrors, True, sSchema, "")

        ' Both data rows come back under the header's column names, with the header not counted as
        ' data.
        Assert.Equal({"SO1 ACME 2", "SO2 BOLT 1"}, dsSample.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("OrderNo") & " " & r("Customer") & " " & r("Qty")).ToArray())
        For Each sColumn In {"OrderNo", "Customer", "Qty"}
            ' The schema has to name each column in a name attribute.
            Assert.Contains("name=""" & sColumn & """", sSchema)
        Next
        ' One success message is recorded and no errors are.
        Assert.Equal({"OK file converted to DataSet."}, lstAdded.Select(Function(x) x.Message).ToArray())
        Assert.Empty(lstErrors)
        Directory.Delete(sIncoming, True)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' With the e-mail template group's CLOUD_EMAIL default on Yes, a preview's options are made for cloud sending: the system's
    ''' mail server and the signed-in user's address; with it off, only the flag is cleared.
    ''' </summary>
    <Fact>
    Public Sub APreviewsOptionsCarryTheCloudSendingSettingsWhenCloudEmailIsOn()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim db = typConnection.dbcConnector
        ' A user is inserted with an e-mail address, and that address is what the cloud options
        ' should carry.
        Assert.True(db.ExecSQL("INSERT INTO [User] ([Username], [Name], [Email]) VALUES ('ANNA', 'Anna Lee', 'anna@example.test')"))
        ' db.Identity gives the new user's ID, which is set as the connection's signed-in user.
        typConnection.chlHandler.UserID = db.Identity
        ' SMTP_SERVER is stored as a system preference, and Initialise below loads it.
        Assert.True(db.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('SYS_PREFERENCES', 'SMTP_SERVER', 'Mail server', 'smtp.example.test')"))
        ' The shared mail server settings are loaded from this connection. The call at the end
        ' reloads them from a fresh connection so later tests do not see this server.
        clsEmailServer.Initialise(typConnection, True)
        Dim typOff As Print_Preview.PrintingOptions = Nothing
        ' With no CLOUD_EMAIL preference the call returns False, yet it still produces options
        ' whose IsCloudEmail flag is cleared.
        Assert.False(clsPrintingOption.SetCloudEmailPrintingOptions(typOff, typConnection))
        Assert.False(typOff.EmailSend.IsCloudEmail)

        Dim lGroupID As Long = TestDatabase.AddParam(typConnection, "CLIENT_PREFERENCES_GROUPNAME", "EMAIL_TEMPLATE", 0)
        ' The cached group names are reset so the group just added is found.
        clsParamVar.Reset(typConnection, "CLIENT_PREFERENCES_GROUPNAME")
        ' CLOUD_EMAIL is defined as a field of the new group, linked through NumField1.
        Assert.True(db.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [Active]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'CLOUD_EMAIL', 'Cloud e-mail', @Group, 1)", New Hashtable From {{"@Group", lGroupID}}))
        ' The preference's default is set to Yes, which is the switch the next call reads.
        Assert.True(clsClientPreferences.InsertClientPreferences(New cls_ClientPreferences With {.GroupNameID = lGroupID, .FieldName = "CLOUD_EMAIL", .DefaultID = clsYesNoVar.Yes(typConnection)}, typConnection))
        Dim typOn As Print_Preview.PrintingOptions = Nothing
        Assert.True(clsPrintingOption.SetCloudEmailPrintingOptions(typOn, typConnection))

        Assert.True(typOn.EmailSend.IsCloudEmail)
        ' The mail server comes from the system preference and the sender from the signed-in
        ' user's e-mail.
        Assert.Equal({"smtp.example.test", "anna@example.test"}, {typOn.EmailSend.SMTPServer, typOn.EmailSend.UserEmail})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        clsEmailServer.Initialise(TestDatabase.Connect(), True)
    End Sub

End Class
