''' <summary>
''' The shared classes' SMS sending: a queued SMS run through clsSendSMS.ProcessSMSLog and
''' clsSendSMS_MessageMedia to the provider's web service, which SmsServerStandIn stands in for on this machine.
''' </summary>
Public Class SharedClassSmsTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    ''' <summary>
    ''' The consignment-created SMS as set up to send through the provider at sHostAndPort, live, and one consignment with
    ''' its receiver's phone; returns the consignment's ID.
    ''' </summary>
    Private Shared Function SeedConsignmentCreatedSms(typConnection As clsConnectionVars, sHostAndPort As String, sReceiverPhone As String) As Long
        ' The consignment-created alert: its recipients' statement (Value), its merge statement (TextField1) and template.
        Dim lRecipientsID As Long = Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title]) VALUES ('smsCreatedReceiver', @p0, '', 0, 0, 0, 0, 0, '', 'Receiver')",
                                        "SELECT [ReceiverTelephoneNo] AS [TelephoneNo] FROM [TMS_Consignment] WHERE [ID] = %DocumentID%")
        ' The merge statement exposes ConsignmentNo, which the template's <<ConsignmentNo>>
        ' placeholder draws on.
        Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title]) VALUES ('smsCreatedMerge', @p0, '', 0, 0, 0, 0, 0, '', 'Merge')",
            "SELECT * FROM (SELECT [ID], [Consignment_Number] AS [ConsignmentNo] FROM [TMS_Consignment]) AS [C]")
        ' Here @p0 is the alert type and @p1 is the recipients statement's ID as text. Value and
        ' TextField1 therefore point the alert at the two statements above.
        Add(typConnection, "UPDATE [Param] SET [Value] = @p1, [TextField1] = 'smsCreatedMerge' WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @p0", EnumEmailAndExportType.Consignment_Created_Alert, lRecipientsID.ToString)
        ' The alert type's own row ID is what the template is attached to through TemplateForID.
        Dim lTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.Consignment_Created_Alert, ManageParameters.ReturnTypes.NumField1)
        ' The receiver's phone is reformatted with this row. In the first test "0400 000 001"
        ' starts with "04", which becomes "614", giving the "61400 000 001" asserted later.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('MOBILE_FORMATS', 'AU', '04', '614')")
        ' The provider and its set-up, which names this machine's stand-in and the account.
        Dim lProviderID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('SMS_PROVIDER', 'MESSAGEMEDIA', 'MessageMedia', 'clsSendSMS_MessageMedia')")
        Dim sPassword As String = "secret"
        ' Encrypt is handed the password before it is stored. The later Authorization check still
        ' expects the plain "secret" with the account "acme".
        Call New CommonLibrary.Encryption().Encrypt(sPassword)
        ' NumField1 ties the set-up to the provider row, TextField1 holds the account, and
        ' TextField2 holds where the service is reached.
        Dim lSetupID As Long = Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [TextField2], [Password]) VALUES ('SMS_SETUP', 'MAIN', 'Main', @p0, 'acme', @p1, @p2)", lProviderID, sHostAndPort, sPassword)
        Assert.True(clsSMSTemplate.InsertSMSTemplate(New cls_SMSTemplate With {.TemplateName = "Created", .TemplateForID = lTypeID, .SMSSetupID = lSetupID, .Message = "Consignment <<ConsignmentNo>> is booked"}, typConnection))
        ' Live mode is switched on, matching the summary's "live" set-up.
        Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [Value]) VALUES ('SYS_PREFERENCES', 'LIVE_MODE', 'Live', '1')")
        ' The receiver's phone goes onto the consignment, where the recipients statement reads it
        ' back through %DocumentID%.
        Dim lConsignmentID As Long = Add(typConnection, "INSERT INTO [TMS_Consignment] ([Consignment_Number], [ReceiverTelephoneNo]) VALUES ('CN000001', @p0)", sReceiverPhone)
        Return lConsignmentID
    End Function

    <Fact>
    Public Sub AQueuedSmsIsMergedAddressedAndSentToTheProvidersService()
        ' Each test builds its own database, so the single SMSLog and SMSLogLine rows read later
        ' belong to that test alone.
        Dim sDatabase As String = TestDatabase.CreateDatabase()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect(sDatabase)
        Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
        Using smsServer As New SmsServerStandIn()
            Dim lConsignmentID As Long = SeedConsignmentCreatedSms(typConnection, smsServer.HostAndPort, "0400 000 001")
            ' Queues the consignment-created SMS for this consignment. ProcessSMSLog later picks
            ' it up from the log.
            Assert.True(clsSMSLog.CreateSMSLog(EnumEmailAndExportType.Consignment_Created_Alert, lConsignmentID, typConnection, 1))

            ' TestingMode is kept so that the Finally can put it back whatever the run leaves it
            ' as.
            Dim bTestingMode As Boolean = clsTestingMode.TestingMode
            Net.ServicePointManager.ServerCertificateValidationCallback = Function(oSender, crtServer, chnChain, eErrors) crtServer.Subject = "CN=127.0.0.1"
            Try
                Call New clsSendSMS().ProcessSMSLog(typConnection)
                smsServer.WaitForRequest()
            Finally
                Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
                clsTestingMode.TestingMode = bTestingMode
            End Try

            Assert.Equal("POST /v1/messages HTTP/1.1", smsServer.RequestLine)
            ' Basic authentication is built from the set-up's account and password as Base64 of
            ' "acme:secret".
            Assert.Equal("Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("acme:secret")), smsServer.Headers("Authorization"))
            ' The template's placeholder has been filled from the merge statement's row for this
            ' consignment.
            Assert.Contains("""content"":""Consignment CN000001 is booked""", smsServer.Body)
            ' The destination is the receiver's phone after the MOBILE_FORMATS rewrite of its "04"
            ' prefix.
            Assert.Contains("""destination_number"":""61400 000 001""", smsServer.Body)
            ' The run closes its connection; the log is read back through a new one.
            Dim typCheck As clsConnectionVars = TestDatabase.Connect(sDatabase)
            Dim rowLog As DataRow = typCheck.dbcConnector.GetDataTable("SELECT [StatusID], [Message] FROM [SMSLog]").Rows(0)
            ' Status IDs are looked up as Param row IDs, so the comparison does not depend on how
            ' the rows were numbered.
            Assert.Equal(clsParamVar.GetID(typCheck, "EMAILLOG_STATUS", EnumEmailLogStatus.Complete, ManageParameters.ReturnTypes.NumField1), CLng(rowLog("StatusID")))
            Assert.Equal("Consignment CN000001 is booked", rowLog("Message"))
            Dim rowLine As DataRow = typCheck.dbcConnector.GetDataTable("SELECT [StatusID], [ExternalMessageID] FROM [SMSLogLine]").Rows(0)
            Assert.Equal(clsParamVar.GetID(typCheck, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Send_Successful, ManageParameters.ReturnTypes.NumField1), CLng(rowLine("StatusID")))
            ' The line keeps the ID the service answered with, here "MSG-" followed by the
            ' destination number.
            Assert.Equal("MSG-61400 000 001", rowLine("ExternalMessageID"))
        End Using
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnSmsIsSentToAProviderWhoseHostIsStoredWithItsScheme()
        Dim sDatabase As String = TestDatabase.CreateDatabase()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect(sDatabase)
        Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
        Using smsServer As New SmsServerStandIn()
            ' The host is stored with its scheme. The checks below show the request still reaches
            ' the same host and port, with Host carrying no scheme.
            Dim lConsignmentID As Long = SeedConsignmentCreatedSms(typConnection, "https://" & smsServer.HostAndPort, "0400 000 001")
            Assert.True(clsSMSLog.CreateSMSLog(EnumEmailAndExportType.Consignment_Created_Alert, lConsignmentID, typConnection, 1))

            Dim bTestingMode As Boolean = clsTestingMode.TestingMode
            Net.ServicePointManager.ServerCertificateValidationCallback = Function(oSender, crtServer, chnChain, eErrors) crtServer.Subject = "CN=127.0.0.1"
            Try
                Call New clsSendSMS().ProcessSMSLog(typConnection)
                smsServer.WaitForRequest()
            Finally
                Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
                clsTestingMode.TestingMode = bTestingMode
            End Try

            Assert.Equal("POST /v1/messages HTTP/1.1", smsServer.RequestLine)
            Assert.Equal(smsServer.HostAndPort, smsServer.Headers("Host"))
            Dim typCheck As clsConnectionVars = TestDatabase.Connect(sDatabase)
            Assert.Equal(clsParamVar.GetID(typCheck, "EMAILLOG_STATUS", EnumEmailLogStatus.Complete, ManageParameters.ReturnTypes.NumField1), CLng(typCheck.dbcConnector.GetDataTable("SELECT [StatusID] FROM [SMSLog]").Rows(0)("StatusID")))
        End Using
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnSmsWithNoReceiverNumberIsFailedWithItsReasonAndNotSent()
        Dim sDatabase As String = TestDatabase.CreateDatabase()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect(sDatabase)
        Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
        Dim lConsignmentID As Long = SeedConsignmentCreatedSms(typConnection, "127.0.0.1:9", "")
        Assert.True(clsSMSLog.CreateSMSLog(EnumEmailAndExportType.Consignment_Created_Alert, lConsignmentID, typConnection, 1))
        Dim bTestingMode As Boolean = clsTestingMode.TestingMode
        Try
            ' No certificate callback is set because no request is expected.
            Call New clsSendSMS().ProcessSMSLog(typConnection)
        Finally
            clsTestingMode.TestingMode = bTestingMode
        End Try

        Dim typCheck As clsConnectionVars = TestDatabase.Connect(sDatabase)
        Dim rowLog As DataRow = typCheck.dbcConnector.GetDataTable("SELECT [StatusID], [ErrorMessage] FROM [SMSLog]").Rows(0)
        Assert.Equal(clsParamVar.GetID(typCheck, "EMAILLOG_STATUS", EnumEmailLogStatus.Fail, ManageParameters.ReturnTypes.NumField1), CLng(rowLog("StatusID")))
        ' The log is failed with its reason rather than left queued.
        Assert.Equal("No recipients found.", rowLog("ErrorMessage"))
        ' No line is created, so no send was attempted for the missing recipient.
        Assert.Equal(0, typCheck.dbcConnector.GetDataTable("SELECT [ID] FROM [SMSLogLine]").Rows.Count)
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

End Class
