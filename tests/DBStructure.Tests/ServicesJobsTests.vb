''' <summary>
''' More of the services' jobs on the stand-in database: consignment import exceptions, the task scheduler's
''' automated test settings and forecast exchange rates.
''' </summary>
Public Class ServicesJobsTests

    <Fact>
    Public Sub ConsignmentImportExceptionsAreKeptUntilCleared()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lAddressTypeID As Long = TestDatabase.AddParam(typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", "RECEIVER_STATE_AND_POSTCODE_EXCEPTION", 0)
        Dim lBlankRefTypeID As Long = TestDatabase.AddParam(typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", "BLANK_REFERENCE", 0)
        Dim typExceptions() As cls_TMS_CNImportExceptions = {
            New cls_TMS_CNImportExceptions With {.RawDataLine = "C1,,2000", .ErrorMessage = "No customer reference", .FileName = "cons.csv", .LogWhen = #2026-05-04 08:00:00#, .ConsignmentImportExceptionTypeID = lBlankRefTypeID},
            New cls_TMS_CNImportExceptions With {.RawDataLine = "C1,REF,9999", .ErrorMessage = "Unknown postcode", .FileName = "cons.csv", .LogWhen = #2026-05-04 08:00:00#, .ConsignmentImportExceptionTypeID = lAddressTypeID}}

        Assert.True(clsCNImportExceptions.SaveCNImportExceptions(44, typExceptions, typConnection))
        Assert.True(clsCNImportExceptions.IsExistExceptions(44, typConnection))
        Assert.True(clsCNImportExceptions.IsExistAddressExceptions(44, typConnection))
        Assert.False(clsCNImportExceptions.IsExistExceptions(45, typConnection))
        Assert.Equal("Unknown postcode", clsCNImportExceptions.GetTMS_CNImportExceptions(" WHERE [ConsignmentID] = 44 AND [ConsignmentImportExceptionTypeID] = " & lAddressTypeID, typConnection).ErrorMessage)

        ' The consignment's exceptions are cleared as its caller does, in one statement.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsCNImportExceptions.GetSQL_Update_TMS_CNImportExceptionsByClearAllByConsignmentID(44, typConnection)))
        Assert.False(clsCNImportExceptions.IsExistExceptions(44, typConnection))
        Assert.False(clsCNImportExceptions.IsExistAddressExceptions(44, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AutomatedTaskTestIsSavedAndItsOutputComparedWithTheExpectedFile()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "svc-tasktest-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sFolder)
        Try
            Dim sOutput As String = IO.Path.Combine(sFolder, "out.csv"), sExpected As String = IO.Path.Combine(sFolder, "expected.csv")
            IO.File.WriteAllText(sOutput, "A,1" & vbCrLf & "B,2")
            IO.File.WriteAllText(sExpected, "A,1" & vbCrLf & "B,2")
            Dim typTest As New TaskSchedulerTestConfiguration With {.TestName = "Invoice export", .SchedulerInstance = "SCHED1", .TaskName = "ExportInvoices", .ClassName = "clsInvoiceExport",
                                                                   .OutputFilePath = sOutput, .CompareOutputFilePath = sExpected, .ClientName = "Acme"}

            Assert.False(clsTaskSchedulerTestConfiguration.IsExist_SYS_TaskScheduleAutomatedTestConfiguration("Invoice export", typConnection))
            Assert.True(clsTaskSchedulerTestConfiguration.InsertSYS_TaskScheduleAutomatedTestConfiguration(typTest, typConnection))
            Dim lstTests As List(Of TaskSchedulerTestConfiguration) = clsTaskSchedulerTestConfiguration.GetSYS_TaskScheduleAutomatedTestConfigurations(" WHERE [SchedulerInstance] = 'SCHED1'", typConnection)
            Assert.Single(lstTests)
            Assert.True(clsTaskSchedulerTestConfiguration.IsExist_SYS_TaskScheduleAutomatedTestConfiguration("Invoice export", typConnection))
            Assert.False(clsTaskSchedulerTestConfiguration.IsExist_SYS_TaskScheduleAutomatedTestConfiguration("Invoice export", typConnection, lstTests(0).ID))

            Assert.True(clsTaskSchedulerTestConfiguration.FileCompare(lstTests(0).OutputFilePath, lstTests(0).CompareOutputFilePath))
            IO.File.WriteAllText(sOutput, "A,1" & vbCrLf & "B,3")
            Assert.False(clsTaskSchedulerTestConfiguration.FileCompare(lstTests(0).OutputFilePath, lstTests(0).CompareOutputFilePath))

            lstTests(0).TaskName = "ExportCredits"
            Assert.True(clsTaskSchedulerTestConfiguration.UpdateSYS_TaskScheduleAutomatedTestConfiguration(lstTests(0), typConnection))
            Assert.Equal("ExportCredits", clsTaskSchedulerTestConfiguration.GetSYS_TaskScheduleAutomatedTestConfiguration(lstTests(0).ID, typConnection).TaskName)
        Finally
            IO.Directory.Delete(sFolder, True)
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheForecastRateInForceOnADateIsUsed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(clsForecastExchangeRate.SaveExchangeRate(New cls_FMS_ForecastExchangeRate With {.CurrencyID = 2, .ExchangeRate = 0.65, .EffectiveDateTime = #2026-01-01#}, typConnection))
        Assert.True(clsForecastExchangeRate.SaveExchangeRate(New cls_FMS_ForecastExchangeRate With {.CurrencyID = 2, .ExchangeRate = 0.7, .EffectiveDateTime = #2026-04-01#}, typConnection))
        ' Saving a rate for a date that has one replaces it.
        Assert.True(clsForecastExchangeRate.SaveExchangeRate(New cls_FMS_ForecastExchangeRate With {.CurrencyID = 2, .ExchangeRate = 0.68, .EffectiveDateTime = #2026-04-01#}, typConnection))
        Assert.True(clsForecastExchangeRate.SaveExchangeRate(New cls_FMS_ForecastExchangeRate With {.CurrencyID = 3, .ExchangeRate = 1.1, .EffectiveDateTime = #2026-02-01#}, typConnection))

        Assert.Equal(0.65D, clsForecastExchangeRate.GetForecastExchangeRate(2, #2026-03-31 17:00:00#, typConnection))
        Assert.Equal(0.68D, clsForecastExchangeRate.GetForecastExchangeRate(2, #2026-05-04#, typConnection))
        Assert.Equal(0D, clsForecastExchangeRate.GetForecastExchangeRate(3, #2026-01-15#, typConnection))
        Assert.Equal(2, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_ForecastExchangeRate] WHERE [CurrencyID] = 2").Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AReceiversAddressOfTheAskedTypeOrElseItsDefaultIsUsed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lAccountsID As Long = TestDatabase.AddParam(typConnection, "EMAIL_TYPE", "ACCOUNTS", 0)
        Dim lBookingsID As Long = TestDatabase.AddParam(typConnection, "EMAIL_TYPE", "BOOKINGS", 0)
        For Each typEmail In {New cls_Email With {.EmailTypeID = lAccountsID, .ReferenceID = 12, .ReferenceType = ReferenceType.SENDERRECEIVER, .EmailAddress = "accounts@acme.test"},
                              New cls_Email With {.EmailTypeID = 0, .ReferenceID = 12, .ReferenceType = ReferenceType.SENDERRECEIVER, .EmailAddress = "info@acme.test", .IsDefault = 1}}
            Assert.True(typConnection.dbcConnector.ExecSQL(clsEmail.GetSQL_SaveEmail(typEmail, typConnection)))
        Next

        Assert.Equal({"accounts@acme.test"}, clsEmail.GetReceiverEmailByTypeOrDefault(ReferenceType.SENDERRECEIVER, 12, lAccountsID, typConnection).Select(Function(e) e.EmailAddress).ToArray)
        Assert.Equal({"info@acme.test"}, clsEmail.GetReceiverEmailByTypeOrDefault(ReferenceType.SENDERRECEIVER, 12, lBookingsID, typConnection).Select(Function(e) e.EmailAddress).ToArray)
        Assert.Equal("info@acme.test", clsEmail.GetDefaultEmail(ReferenceType.SENDERRECEIVER, 12, typConnection).EmailAddress)
        Assert.Equal("", clsEmail.GetDefaultEmail(ReferenceType.SENDERRECEIVER, 13, typConnection).EmailAddress & "")
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReportLinksAreSavedOnlyWhenChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim clsLinks As New clsFormsReportFormat(typConnection)
        Dim lstLinks As New List(Of cls_FormsReportFormat) From {
            New cls_FormsReportFormat With {.SystemModuleID = 1, .ReportItemID = enumICSFormsReportItem.Consignment, .UseReportFormatID = 40, .Active = DBConnector.YesNoType.Yes, ._IsModified = True},
            New cls_FormsReportFormat With {.SystemModuleID = 1, .ReportItemID = enumICSFormsReportItem.Consignment_Label, .UseReportFormatID = 41, .Active = DBConnector.YesNoType.Yes}}

        Assert.True(clsLinks.SaveReportLinks(lstLinks))
        Dim typLink As cls_FormsReportFormat = clsLinks.GetFormsReportFormat(" WHERE [ReportItemID] = " & CInt(enumICSFormsReportItem.Consignment))
        Assert.Equal(40L, typLink.UseReportFormatID)
        Assert.Equal(0L, clsLinks.GetFormsReportFormat(" WHERE [ReportItemID] = " & CInt(enumICSFormsReportItem.Consignment_Label)).ID)

        typLink.UseReportFormatID = 42
        typLink._IsModified = True
        Assert.True(clsLinks.SaveReportLinks(New List(Of cls_FormsReportFormat) From {typLink}))
        Assert.Equal(42L, clsLinks.GetFormsReportFormat(typLink.ID).UseReportFormatID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ASignatureSavedForAnInvoiceIsPrintedWithIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim bmpSignature As New Drawing.Bitmap(4, 2)
        bmpSignature.SetPixel(1, 1, Drawing.Color.Black)
        Assert.True(clsSignatureImage.InsertSignatureImage(New cls_SignatureImage With {.ImageContent = bmpSignature, .ReferenceID = 31, .ReferenceTypeEnum = EnumSignatureImageReferenceType.SalesOrder, .InvoiceID = 70}, typConnection))

        Dim hstImages As New Hashtable
        clsInvoice.SetInvoiceSignature(70, hstImages, "Signature", typConnection)
        Dim imgPrinted As Drawing.Image = CType(hstImages("Signature"), Drawing.Image)
        Assert.Equal(4, imgPrinted.Width)
        Assert.Equal(Drawing.Color.Black.ToArgb, CType(imgPrinted, Drawing.Bitmap).GetPixel(1, 1).ToArgb)
        clsInvoice.SetInvoiceSignature(71, hstImages, "Other", typConnection)
        Assert.False(hstImages.ContainsKey("Other"))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SupportNoteDocumentsAreListedWithTheirAuthorAndRemoved()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        Dim lUserID As Long = CLng(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [User] WHERE [Username] = 'ANNA'").Rows(0)(0))
        Assert.True(clsDocument_Support_Note.InsertDocument_Support_Note(New cls_Document_Support_Note With {.SupportNoteID = 5, .CreateByID = lUserID, .DocumentPath = "\\server\support", .DocumentName = "screenshot.rtf"}, typConnection))

        Dim drDocument As DataRow = clsDocument_Support_Note.GetDocument_Support_Note_SupportNoteID(5, typConnection).Tables(0).Rows(0)
        Assert.Equal("ANNA", drDocument("Username").ToString)
        Dim typDocument As cls_Document_Support_Note = clsDocument_Support_Note.GetDocument_Support_Note(CLng(drDocument("ID")), typConnection)
        Assert.Equal("screenshot.rtf", typDocument.DocumentName)
        typDocument.DocumentName = "screenshot-2.rtf"
        Assert.True(clsDocument_Support_Note.UpdateDocument_Support_Note(typDocument, typConnection))
        Assert.Equal("screenshot-2.rtf", clsDocument_Support_Note.GetDocument_Support_Note(typDocument.ID, typConnection).DocumentName)

        Assert.True(clsDocument_Support_Note.DeleteDocument_Support_Note(typDocument, typConnection))
        Assert.Equal(0, clsDocument_Support_Note.GetDocument_Support_Note_SupportNoteID(5, typConnection).Tables(0).Rows.Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
