''' <summary>
''' The services' jobs on the stand-in database: consignment import exceptions, the task scheduler's
''' automated test settings and forecast exchange rates.
''' </summary>
Public Class ServicesJobsTests

    ''' <summary>
    ''' Saving import exceptions for one consignment makes both the general and the address
    ''' existence checks true for it. Clearing by consignment then makes both false, and no message
    ''' is logged along the way.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentImportExceptionsAreKeptUntilCleared()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' AddParam returns the new parameter's ID. The two exception types get separate IDs, so
        ' each saved exception below can be told apart by its type.
        Dim lAddressTypeID As Long = TestDatabase.AddParam(typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", "RECEIVER_STATE_AND_POSTCODE_EXCEPTION", 0)
        Dim lBlankRefTypeID As Long = TestDatabase.AddParam(typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", "BLANK_REFERENCE", 0)
        Dim typExceptions() As cls_TMS_CNImportExceptions = {
            New cls_TMS_CNImportExceptions With {.RawDataLine = "C1,,2000", .ErrorMessage = "No customer reference", .FileName = "cons.csv", .LogWhen = #2026-05-04 08:00:00#, .ConsignmentImportExceptionTypeID = lBlankRefTypeID},
            New cls_TMS_CNImportExceptions With {.RawDataLine = "C1,REF,9999", .ErrorMessage = "Unknown postcode", .FileName = "cons.csv", .LogWhen = #2026-05-04 08:00:00#, .ConsignmentImportExceptionTypeID = lAddressTypeID}}

        ' Both exceptions are saved under consignment 44, which is passed separately from the
        ' exception objects.
        Assert.True(clsCNImportExceptions.SaveCNImportExceptions(44, typExceptions, typConnection))
        Assert.True(clsCNImportExceptions.IsExistExceptions(44, typConnection))
        Assert.True(clsCNImportExceptions.IsExistAddressExceptions(44, typConnection))
        ' Existence is checked per consignment: nothing was saved for 45, so the check is false
        ' even though 44 has rows.
        Assert.False(clsCNImportExceptions.IsExistExceptions(45, typConnection))
        ' The filter is passed as a raw SQL fragment with the type ID joined in as text. The
        ' method returns a single exception, and the one matching the address type is the "Unknown
        ' postcode" line.
        Assert.Equal("Unknown postcode", clsCNImportExceptions.GetTMS_CNImportExceptions(" WHERE [ConsignmentID] = 44 AND [ConsignmentImportExceptionTypeID] = " & lAddressTypeID, typConnection).ErrorMessage)

        ' The consignment's exceptions are cleared as its caller does, in one statement.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsCNImportExceptions.GetSQL_Update_TMS_CNImportExceptionsByClearAllByConsignmentID(44, typConnection)))
        ' After the clearing SQL runs, neither check finds anything for 44, so the general and
        ' address checks both honour the clear.
        Assert.False(clsCNImportExceptions.IsExistExceptions(44, typConnection))
        Assert.False(clsCNImportExceptions.IsExistAddressExceptions(44, typConnection))
        ' An empty history means the save, checks, read and clear recorded no messages on the
        ' connection's handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' An automated test setting is saved, found by name and read back by scheduler instance. Its
    ''' output file is compared with the expected file, and the setting is then updated by ID.
    ''' </summary>
    <Fact>
    Public Sub AutomatedTaskTestIsSavedAndItsOutputComparedWithTheExpectedFile()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The "N" format gives 32 hex digits with no hyphens. Each run therefore gets its own
        ' temporary folder and can't collide with another run's files.
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "svc-tasktest-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sFolder)
        Try
            Dim sOutput As String = IO.Path.Combine(sFolder, "out.csv"), sExpected As String = IO.Path.Combine(sFolder, "expected.csv")
            IO.File.WriteAllText(sOutput, "A,1" & vbCrLf & "B,2")
            IO.File.WriteAllText(sExpected, "A,1" & vbCrLf & "B,2")
            Dim typTest As New TaskSchedulerTestConfiguration With {.TestName = "Invoice export", .SchedulerInstance = "SCHED1", .TaskName = "ExportInvoices", .ClassName = "clsInvoiceExport",
                                                                   .OutputFilePath = sOutput, .CompareOutputFilePath = sExpected, .ClientName = "Acme"}

            ' Before the insert there is no setting named "Invoice export", so the later true
            ' result comes from this test's own row.
            Assert.False(clsTaskSchedulerTestConfiguration.IsExist_SYS_TaskScheduleAutomatedTestConfiguration("Invoice export", typConnection))
            Assert.True(clsTaskSchedulerTestConfiguration.InsertSYS_TaskScheduleAutomatedTestConfiguration(typTest, typConnection))
            ' The filter is passed as a raw SQL fragment. Exactly one setting is expected for
            ' instance SCHED1.
            Dim lstTests As List(Of TaskSchedulerTestConfiguration) = clsTaskSchedulerTestConfiguration.GetSYS_TaskScheduleAutomatedTestConfigurations(" WHERE [SchedulerInstance] = 'SCHED1'", typConnection)
            Assert.Single(lstTests)
            Assert.True(clsTaskSchedulerTestConfiguration.IsExist_SYS_TaskScheduleAutomatedTestConfiguration("Invoice export", typConnection))
            ' Passing the row's own ID leaves that row out of the name check, so a setting being
            ' edited doesn't count as a duplicate of itself.
            Assert.False(clsTaskSchedulerTestConfiguration.IsExist_SYS_TaskScheduleAutomatedTestConfiguration("Invoice export", typConnection, lstTests(0).ID))

            ' The paths compared are the ones read back from the database, so the saved file paths
            ' must round-trip unchanged.
            Assert.True(clsTaskSchedulerTestConfiguration.FileCompare(lstTests(0).OutputFilePath, lstTests(0).CompareOutputFilePath))
            IO.File.WriteAllText(sOutput, "A,1" & vbCrLf & "B,3")
            Assert.False(clsTaskSchedulerTestConfiguration.FileCompare(lstTests(0).OutputFilePath, lstTests(0).CompareOutputFilePath))

            lstTests(0).TaskName = "ExportCredits"
            Assert.True(clsTaskSchedulerTestConfiguration.UpdateSYS_TaskScheduleAutomatedTestConfiguration(lstTests(0), typConnection))
            Assert.Equal("ExportCredits", clsTaskSchedulerTestConfiguration.GetSYS_TaskScheduleAutomatedTestConfiguration(lstTests(0).ID, typConnection).TaskName)
        Finally
            ' Runs even when an assertion fails, and the True argument deletes the folder with its
            ' files.
            IO.Directory.Delete(sFolder, True)
        End Try
        ' Checked after the Finally, so the file clean-up is not counted in the message history.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Each lookup gets the rate whose effective date is the latest one on or before the asked date
    ''' for that currency. A currency with no rate that early gives zero.
    ''' </summary>
    <Fact>
    Public Sub TheForecastRateInForceOnADateIsUsed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' For currency 2, the rate 0.65 holds from 1 January and the rate 0.7 from 1 April.
        Assert.True(clsForecastExchangeRate.SaveExchangeRate(New cls_FMS_ForecastExchangeRate With {.CurrencyID = 2, .ExchangeRate = 0.65, .EffectiveDateTime = #2026-01-01#}, typConnection))
        Assert.True(clsForecastExchangeRate.SaveExchangeRate(New cls_FMS_ForecastExchangeRate With {.CurrencyID = 2, .ExchangeRate = 0.7, .EffectiveDateTime = #2026-04-01#}, typConnection))
        ' Saving a rate for a date that has one replaces it.
        Assert.True(clsForecastExchangeRate.SaveExchangeRate(New cls_FMS_ForecastExchangeRate With {.CurrencyID = 2, .ExchangeRate = 0.68, .EffectiveDateTime = #2026-04-01#}, typConnection))
        Assert.True(clsForecastExchangeRate.SaveExchangeRate(New cls_FMS_ForecastExchangeRate With {.CurrencyID = 3, .ExchangeRate = 1.1, .EffectiveDateTime = #2026-02-01#}, typConnection))

        ' 31 March at 17:00 falls before 1 April, so the January rate of 0.65 applies.
        Assert.Equal(0.65D, clsForecastExchangeRate.GetForecastExchangeRate(2, #2026-03-31 17:00:00#, typConnection))
        ' 4 May falls after 1 April, so the rate that applies is 0.68, the one that replaced 0.7.
        Assert.Equal(0.68D, clsForecastExchangeRate.GetForecastExchangeRate(2, #2026-05-04#, typConnection))
        ' 15 January is before currency 3's only date of 1 February. With no rate in force, the
        ' result is 0 rather than 1.1.
        Assert.Equal(0D, clsForecastExchangeRate.GetForecastExchangeRate(3, #2026-01-15#, typConnection))
        ' Two rows for currency 2 after three saves shows that the second 1 April save replaced a
        ' row rather than adding one.
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_ForecastExchangeRate] WHERE [CurrencyID] = 2").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A receiver's address of the asked email type is returned when one exists. Otherwise the
    ''' receiver's default address is returned.
    ''' </summary>
    <Fact>
    Public Sub AReceiversAddressOfTheAskedTypeOrElseItsDefaultIsUsed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lAccountsID As Long = TestDatabase.AddParam(typConnection, "EMAIL_TYPE", "ACCOUNTS", 0)
        Dim lBookingsID As Long = TestDatabase.AddParam(typConnection, "EMAIL_TYPE", "BOOKINGS", 0)
        ' Receiver 12 gets one ACCOUNTS address and one untyped default address (type 0, IsDefault
        ' 1). BOOKINGS has no address.
        For Each typEmail In {New cls_Email With {.EmailTypeID = lAccountsID, .ReferenceID = 12, .ReferenceType = ReferenceType.SENDERRECEIVER, .EmailAddress = "accounts@acme.test"},
                              New cls_Email With {.EmailTypeID = 0, .ReferenceID = 12, .ReferenceType = ReferenceType.SENDERRECEIVER, .EmailAddress = "info@acme.test", .IsDefault = 1}}
            ' GetSQL_SaveEmail only builds the statement, and the test runs it itself through
            ' ExecSQL.
            Assert.True(typConnection.dbcConnector.ExecSQL(clsEmail.GetSQL_SaveEmail(typEmail, typConnection)))
        Next

        ' Asking for ACCOUNTS returns only the typed address; the default is not added alongside
        ' it.
        Assert.Equal({"accounts@acme.test"}, clsEmail.GetReceiverEmailByTypeOrDefault(ReferenceType.SENDERRECEIVER, 12, lAccountsID, typConnection).Select(Function(e) e.EmailAddress).ToArray)
        ' BOOKINGS has no address, so the result falls back to the single default address.
        Assert.Equal({"info@acme.test"}, clsEmail.GetReceiverEmailByTypeOrDefault(ReferenceType.SENDERRECEIVER, 12, lBookingsID, typConnection).Select(Function(e) e.EmailAddress).ToArray)
        Assert.Equal("info@acme.test", clsEmail.GetDefaultEmail(ReferenceType.SENDERRECEIVER, 12, typConnection).EmailAddress)
        ' Receiver 13 has no addresses. The call still returns an object, and & "" makes a Nothing
        ' address compare equal to "".
        Assert.Equal("", clsEmail.GetDefaultEmail(ReferenceType.SENDERRECEIVER, 13, typConnection).EmailAddress & "")
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Only links flagged with _IsModified are written. An existing link is updated in place when
    ''' it is flagged again.
    ''' </summary>
    <Fact>
    Public Sub ReportLinksAreSavedOnlyWhenChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim clsLinks As New clsFormsReportFormat(typConnection)
        ' Only the Consignment link is flagged as modified. The Consignment_Label link is left
        ' unflagged to show that it is skipped.
        Dim lstLinks As New List(Of cls_FormsReportFormat) From {
            New cls_FormsReportFormat With {.SystemModuleID = 1, .ReportItemID = enumICSFormsReportItem.Consignment, .UseReportFormatID = 40, .Active = DBConnector.YesNoType.Yes, ._IsModified = True},
            New cls_FormsReportFormat With {.SystemModuleID = 1, .ReportItemID = enumICSFormsReportItem.Consignment_Label, .UseReportFormatID = 41, .Active = DBConnector.YesNoType.Yes}}

        Assert.True(clsLinks.SaveReportLinks(lstLinks))
        Dim typLink As cls_FormsReportFormat = clsLinks.GetFormsReportFormat(" WHERE [ReportItemID] = " & CInt(enumICSFormsReportItem.Consignment))
        Assert.Equal(40L, typLink.UseReportFormatID)
        ' The unflagged label link was never saved. The lookup returns an object whose ID is 0
        ' rather than Nothing.
        Assert.Equal(0L, clsLinks.GetFormsReportFormat(" WHERE [ReportItemID] = " & CInt(enumICSFormsReportItem.Consignment_Label)).ID)

        ' typLink came from the database, so it carries its row ID, and the save updates that row
        ' instead of inserting a new one.
        typLink.UseReportFormatID = 42
        typLink._IsModified = True
        Assert.True(clsLinks.SaveReportLinks(New List(Of cls_FormsReportFormat) From {typLink}))
        Assert.Equal(42L, clsLinks.GetFormsReportFormat(typLink.ID).UseReportFormatID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A signature image saved against an invoice ID is put into the given Hashtable under the
    ''' given key. An invoice without a signature adds no key.
    ''' </summary>
    <Fact>
    Public Sub ASignatureSavedForAnInvoiceIsPrintedWithIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim bmpSignature As New Drawing.Bitmap(4, 2)
        bmpSignature.SetPixel(1, 1, Drawing.Color.Black)
        ' The image's reference is sales order 31, but the later lookup is by InvoiceID 70.
        Assert.True(clsSignatureImage.InsertSignatureImage(New cls_SignatureImage With {.ImageContent = bmpSignature, .ReferenceID = 31, .ReferenceTypeEnum = EnumSignatureImageReferenceType.SalesOrder, .InvoiceID = 70}, typConnection))

        Dim hstImages As New Hashtable
        clsInvoice.SetInvoiceSignature(70, hstImages, "Signature", typConnection)
        Dim imgPrinted As Drawing.Image = CType(hstImages("Signature"), Drawing.Image)
        Assert.Equal(4, imgPrinted.Width)
        Assert.Equal(Drawing.Color.Black.ToArgb, CType(imgPrinted, Drawing.Bitmap).GetPixel(1, 1).ToArgb)
        ' Invoice 71 has no signature, and the call leaves the Hashtable without an "Other" key.
        clsInvoice.SetInvoiceSignature(71, hstImages, "Other", typConnection)
        Assert.False(hstImages.ContainsKey("Other"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A document saved for a support note is listed with its author's username. It is then read by
    ''' ID, renamed, updated and deleted.
    ''' </summary>
    <Fact>
    Public Sub SupportNoteDocumentsAreListedWithTheirAuthorAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        ' The user's ID is read back after the insert so the document can name its creator through
        ' CreateByID.
        Dim lUserID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [User] WHERE [Username] = 'ANNA'").Rows(0)(0))
        Assert.True(clsDocument_Support_Note.InsertDocument_Support_Note(New cls_Document_Support_Note With {.SupportNoteID = 5, .CreateByID = lUserID, .DocumentPath = "\\server\support", .DocumentName = "screenshot.rtf"}, typConnection))

        ' The listing by support note ID is a DataSet whose first table holds a Username column.
        ' That column comes from the user row matched by CreateByID.
        Dim drDocument As DataRow = clsDocument_Support_Note.GetDocument_Support_Note_SupportNoteID(5, typConnection).Tables(0).Rows(0)
        Assert.Equal("ANNA", drDocument("Username").ToString)
        Dim typDocument As cls_Document_Support_Note = clsDocument_Support_Note.GetDocument_Support_Note(CLng(drDocument("ID")), typConnection)
        Assert.Equal("screenshot.rtf", typDocument.DocumentName)
        typDocument.DocumentName = "screenshot-2.rtf"
        Assert.True(clsDocument_Support_Note.UpdateDocument_Support_Note(typDocument, typConnection))
        Assert.Equal("screenshot-2.rtf", clsDocument_Support_Note.GetDocument_Support_Note(typDocument.ID, typConnection).DocumentName)

        ' After deletion, the listing for support note 5 has no rows.
        Assert.True(clsDocument_Support_Note.DeleteDocument_Support_Note(typDocument, typConnection))
        Assert.Equal(0, clsDocument_Support_Note.GetDocument_Support_Note_SupportNoteID(5, typConnection).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A column saved in one language keeps its heading and width. Saves made while another
    ''' language is current are kept apart for that language.
    ''' </summary>
    <Fact>
    Public Sub AGridsColumnHeadingIsKeptPerLanguage()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The LANGCOMBO preference is added with the extra value 1 before any save in a second
        ' language.
        TestDatabase.AddParam(typConnection, "SYS_PREFERENCES", "LANGCOMBO", 0, 1)
        Assert.True(clsGridInfo.SaveGridInfo({New cls_GridInfo With {.Name = "frmSvcListing", .DBFieldName = "Code", .HeaderText = "Code", .ColWidth = 80, .Position = 1}}, typConnection))
        ' The column's ID is read back so the saves in language 2 address the same column row.
        Dim lColumnID As Long = CLng(clsGridInfo.GetGridInfoLines("frmSvcListing", typConnection).Tables(0).Rows(0)("ID"))

        ' A user working in another language renames the column for that language only, twice.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        ' Saved while language 2 is current, with the same ID. The heading "Codigo" and the width
        ' 90 are expected to apply to language 2 only.
        Assert.True(clsGridInfo.SaveGridInfo({New cls_GridInfo With {.ID = lColumnID, .Name = "frmSvcListing", .DBFieldName = "Code", .HeaderText = "Codigo", .ColWidth = 90, .Position = 1}}, typConnection))
        Assert.True(clsGridInfo.SaveGridInfo({New cls_GridInfo With {.ID = lColumnID, .Name = "frmSvcListing", .DBFieldName = "Code", .HeaderText = "Cod.", .ColWidth = 95, .Position = 1}}, typConnection))
        Dim drColumn As DataRow = clsGridInfo.GetGridInfoLines("frmSvcListing", typConnection).Tables(0).Rows(0)
        Assert.Equal("Cod.", drColumn("HeaderText").ToString)
        Assert.Equal(95, CInt(drColumn("ColWidth")))
        ' The per-language row exists for this column and language 2.
        Assert.True(clsGridInfo_ML.IsExist_GridInfo_ML(lColumnID, 2, typConnection))

        ' Back in language 1, the original "Code" and 80 are read. The width as well as the
        ' heading is kept per language.
        typConnection.chlHandler.Language.CurrentLanguageID = 1
        drColumn = clsGridInfo.GetGridInfoLines("frmSvcListing", typConnection).Tables(0).Rows(0)
        Assert.Equal("Code", drColumn("HeaderText").ToString)
        Assert.Equal(80, CInt(drColumn("ColWidth")))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A class's sync status is saved with its get and post GUIDs and its request time. It is then
    ''' found by class name and read back.
    ''' </summary>
    <Fact>
    Public Sub TheLastSyncOfAClassIsKeptWithItsGuids()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim gGet As Guid = Guid.NewGuid, gPost As Guid = Guid.NewGuid
        ' 14:05:09 at +02:00 is 12:05:09 UTC.
        Dim dtoRequest As New DateTimeOffset(2026, 5, 4, 14, 5, 9, TimeSpan.FromHours(2))
        Dim typStatus As New cls_SyncLogStatus With {.ClassName = "cls_Debtor", .SyncRequestDateTime = dtoRequest, .LastGetSyncDateTime = dtoRequest, .LastGetSyncGUID = gGet,
                                                     .WarehouseID = 1, .SyncStatus = SyncStatus.Completed, .LastPostSyncDateTime = dtoRequest, .LastPostSyncGUID = gPost, .SyncConfigID = 6}

        Assert.False(clsSyncLogStatus.IsExist_SyncLogStatus("cls_Debtor", typConnection))
        Assert.True(clsSyncLogStatus.InsertSyncLogStatus(typStatus, typConnection))
        Dim lstStatus As List(Of cls_SyncLogStatus) = clsSyncLogStatus.GetSyncLogStatusList(" WHERE [ClassName] = 'cls_Debtor'", typConnection)
        Assert.Single(lstStatus)
        Assert.Equal(gGet, lstStatus(0).LastGetSyncGUID)
        Assert.Equal(gPost, lstStatus(0).LastPostSyncGUID)
        ' UTC instants are compared, so the check holds even if the stored offset differs, as long
        ' as the moment is the same.
        Assert.Equal(dtoRequest.UtcDateTime, lstStatus(0).SyncRequestDateTime.UtcDateTime)
        Assert.True(clsSyncLogStatus.IsExist_SyncLogStatus("cls_Debtor", typConnection))
        ' Passing the row's own ID leaves it out of the check, so a status being edited doesn't
        ' count as a duplicate of itself.
        Assert.False(clsSyncLogStatus.IsExist_SyncLogStatus("cls_Debtor", typConnection, lstStatus(0).ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A status saved and updated while the thread's culture is de-DE reads back with the same
    ''' afternoon instants.
    ''' </summary>
    <Fact>
    Public Sub ASyncStatusKeepsItsAfternoonTimesWhereTheCultureIsGerman()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dtoRequest As New DateTimeOffset(2026, 5, 4, 14, 5, 9, TimeSpan.FromHours(2))
        Dim typStatus As New cls_SyncLogStatus With {.ClassName = "cls_Debtor", .WarehouseID = 1, .SyncRequestDateTime = dtoRequest, .LastGetSyncDateTime = dtoRequest, .LastPostSyncDateTime = dtoRequest}
        ' The current culture is kept so the Finally block can restore it for any later code on
        ' this thread.
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(clsSyncLogStatus.InsertSyncLogStatus(typStatus, typConnection))
            ' The status is read back to get its ID before the update.
            typStatus = clsSyncLogStatus.GetSyncLogStatus(" WHERE [ClassName] = 'cls_Debtor'", typConnection)
            ' The post time moves to 15:05:09 at +02:00, one hour after the request time.
            typStatus.LastPostSyncDateTime = dtoRequest.AddHours(1)
            Assert.True(clsSyncLogStatus.UpdateSyncLogStatus(typStatus, typConnection))
        Finally
            ' The culture is restored even when the insert or update fails.
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        ' Read by ID after the culture is restored.
        Dim typRead As cls_SyncLogStatus = clsSyncLogStatus.GetSyncLogStatus(typStatus.ID, typConnection)
        ' Each DateTimeOffset is compared as an instant, so 14:05 and 15:05 must both survive the
        ' save and the update made under de-DE.
        Assert.Equal({dtoRequest, dtoRequest.AddHours(1)}, {typRead.SyncRequestDateTime, typRead.LastPostSyncDateTime})
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A new layout row is created, filled with its layout, view and grid names, read back and then
    ''' deleted by ID.
    ''' </summary>
    <Fact>
    Public Sub AUsersGridLayoutIsSavedUnderItsViewAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim clsLayouts As New clsGridLayouts(typConnection, typConnection.chlHandler)

        ' New_row returns a row that already has an ID and the view name "NewRecord". Update_row
        ' then fills in that row.
        Dim drNew As DataRow = clsLayouts.New_row()
        Assert.Equal("NewRecord", drNew("UniqueViewName").ToString)
        Assert.True(clsLayouts.Update_row(CLng(drNew("ID")), "<layout cols='3'/>", "Debtors by state", "ANNA", "Accounts", "frmDebtorListing", "grdDebtors"))
        ' Requery returns the layouts as a table, and this test's layout is expected to be its
        ' first row.
        Dim drSaved As DataRow = clsLayouts.Requery().Rows(0)
        Assert.Equal("Debtors by state", drSaved("UniqueViewName").ToString)
        Assert.Equal("<layout cols='3'/>", drSaved("Layout").ToString)
        Assert.Equal("grdDebtors", drSaved("GridName").ToString)

        Assert.True(clsLayouts.Delete_GridLayouts_row(CLng(drNew("ID"))))
        ' After the delete, the requery returns no rows.
        Assert.Equal(0, clsLayouts.Requery().Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A scan with an empty barcode is refused with a message. A valid scan is logged, read back by
    ''' barcode and has its quantity updated.
    ''' </summary>
    <Fact>
    Public Sub ABarcodeScanIsLoggedAndItsQuantityCorrected()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The empty barcode makes the insert return False and log "[Barcode] cannot be empty.".
        Assert.False(clsBarcodeScanLog.InsertBarcodeScanLog(New cls_BarcodeScanLog With {.Barcode = ""}, typConnection))
        Assert.Contains("[Barcode] cannot be empty.", typConnection.chlHandler.GetMessageHistory())
        typConnection = TestDatabase.Connect()
        Assert.True(clsBarcodeScanLog.InsertBarcodeScanLog(New cls_BarcodeScanLog With {.Barcode = "CN0001-01", .ScanDate = #2026-05-04 07:45:00#, .UserID = 3, .DepotID = 2, .ManifestID = 9, .ScanQuantity = 1, .CNItemLineID = 14}, typConnection))

        Dim typScan As cls_BarcodeScanLog = clsBarcodeScanLog.GetBarcodeScanLog(" WHERE [Barcode] = 'CN0001-01'", typConnection)
        Assert.Equal(14L, typScan.CNItemLineID)
        typScan.ScanQuantity = 3
        Assert.True(clsBarcodeScanLog.UpdateBarcodeScanLog(typScan, typConnection))
        ' The updated quantity reads back as the decimal 3.
        Assert.Equal(3D, clsBarcodeScanLog.GetBarcodeScanLog(typScan.ID, typConnection).ScanQuantity)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A question set is saved with its lines. An update saves the lines the set holds after an
    ''' edit.
    ''' </summary>
    <Fact>
    Public Sub AQuestionSetIsSavedWithItsQuestionsInOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSet As New cls_TMS_QuestionSet With {.Code = "PRETRIP", .Description = "Pre-trip checks"}
        typSet.Lines.Add(New cls_TMS_QuestionSetLine With {.LineNo = 1, .QuestionID = 11})
        typSet.Lines.Add(New cls_TMS_QuestionSetLine With {.LineNo = 2, .QuestionID = 12})

        Assert.True(clsQuestionSet.InsertTMS_QuestionSet(typSet, typConnection))
        Assert.True(clsQuestionSet.IsExist_TMS_QuestionSet("PRETRIP", 0, typConnection))
        Assert.False(clsQuestionSet.IsExist_TMS_QuestionSet("PRETRIP", typSet.ID, typConnection))
        ' The lines are read through a DataView ordered by LineNo, so questions 11 and 12 come
        ' back in line order.
        Dim dtvLines As DataView = typConnection.dbcConnector.GetDataView(clsQuestionSetLine.GetSQL_TMS_QuestionSetLine(" WHERE [QuestionSetID] = " & typSet.ID & " ORDER BY [LineNo]", typConnection))
        ' Populate_TMS_QuestionSetLine builds one line from the view at the given row index.
        Assert.Equal({11L, 12L}, Enumerable.Range(0, dtvLines.Count).Select(Function(i) clsQuestionSetLine.Populate_TMS_QuestionSetLine(dtvLines, typConnection, i).QuestionID).ToArray)

        ' An edit saves the set's questions as it now holds them.
        typSet.Description = "Daily pre-trip checks"
        typSet.Lines.RemoveAt(0)
        Assert.True(clsQuestionSet.UpdateTMS_QuestionSet(typSet, typConnection))
        Assert.Equal("Daily pre-trip checks", clsQuestionSet.GetTMS_QuestionSet(typSet.ID, typConnection).Description)
        ' After the update, the line found for the set is question 12's.
        Assert.Equal(12L, clsQuestionSetLine.GetTMS_QuestionSetLine(" WHERE [QuestionSetID] = " & typSet.ID, typConnection).QuestionID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' A creditor's number for a mailing type uses the telephone type chosen for that mailing.
    ''' Otherwise it uses the default number, and the default fax when a fax is asked for.
    ''' </summary>
    <Fact>
    Public Sub ACreditorsNumberForAMailingIsItsChosenTypeOrElseItsDefault()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lPhoneID As Long = clsParamVar.GetID(typConnection, "TELEPHONE_TYPE", TelephoneType.Telephone, ManageParameters.ReturnTypes.FlagField1)
        Dim lAccountsID As Long = TestDatabase.AddParam(typConnection, "TELEPHONE_TYPE", "ACCOUNTS", 0, 0)
        Dim lFaxID As Long = clsParamVar.GetID(typConnection, "TELEPHONE_TYPE", TelephoneType.Fax, ManageParameters.ReturnTypes.FlagField1)
        Dim lRemittanceID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 4, ManageParameters.ReturnTypes.NumField1)
        ' Creditor 5 gets a default telephone, an ACCOUNTS number and a default fax.
        For Each typPhone In {New cls_Telephone With {.TelephoneTypeID = lPhoneID, .ReferenceID = 5, .ReferenceType = ReferenceType.CREDITOR, .TelephoneNo = "02 9000 0001", .IsDefault = 1},
                              New cls_Telephone With {.TelephoneTypeID = lAccountsID, .ReferenceID = 5, .ReferenceType = ReferenceType.CREDITOR, .TelephoneNo = "02 9000 0002"},
                              New cls_Telephone With {.TelephoneTypeID = lFaxID, .ReferenceID = 5, .ReferenceType = ReferenceType.CREDITOR, .TelephoneNo = "02 9000 0009", .IsDefault = 1}}
            Assert.True(typConnection.dbcConnector.ExecSQL(clsTelephone.GetSQL_SaveTelephone(typPhone, typConnection)))
        Next
        ' The comms row ties mailing type 4 to the ACCOUNTS telephone type, with both values
        ' passed as named parameters.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [CreditorCommsDetails] ([CreditorID], [ExportMailingTypeID], [TelephoneTypeID]) VALUES (5, @MailingID, @TypeID)",
                                                       New Hashtable From {{"@MailingID", lRemittanceID}, {"@TypeID", lAccountsID}}))

        ' Mailing 4 chooses ACCOUNTS, so its number 02 9000 0002 is returned.
        Assert.Equal("02 9000 0002", clsTelephone.GetDefaultTelephoneFax(ReferenceType.CREDITOR, 5, 4, False, typConnection).TelephoneNo)
        ' Mailing 5 has no comms row, so the default telephone 02 9000 0001 is returned.
        Assert.Equal("02 9000 0001", clsTelephone.GetDefaultTelephoneFax(ReferenceType.CREDITOR, 5, 5, False, typConnection).TelephoneNo)
        ' With True, the fax is asked for and the default fax 02 9000 0009 is returned, even for
        ' mailing 4, whose chosen type is ACCOUNTS.
        Assert.Equal("02 9000 0009", clsTelephone.GetDefaultTelephoneFax(ReferenceType.CREDITOR, 5, 4, True, typConnection).TelephoneNo)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
