''' <summary>
''' The mails that take their server and default addresses from the site's EMAIL_SETUP row: the row
''' whose Code holds the ID of the EMAILING_TYPE row of the type the mail asks for.
''' </summary>
Public Class EmailSetupTests

    ''' <summary>
    ''' The site's mail set-up for one emailing type: server, sender (Description), default receiver
    ''' (TextField2) and port (NumField2), keyed by the EMAILING_TYPE row's ID in its Code.
    ''' </summary>
    Friend Shared Sub AddSetup(typConnection As clsConnectionVars, eType As eEmailingType, sServer As String, sSender As String, Optional sReceiver As String = "", Optional iPort As Integer = 0)
        ' GetID turns the enum value into the ID of its EMAILING_TYPE row. That ID, written as
        ' text into Code, is the only thing tying this set-up row to its type. A lookup that
        ' matched on anything else would not find the row.
        Dim lTypeID As Long = clsParamVar.GetID(typConnection, "EMAILING_TYPE", eType, ManageParameters.ReturnTypes.NumField1)
        ' The columns map as follows: Description holds the sender, TextField1 the server,
        ' TextField2 the default receiver and NumField2 the port. Callers pass either "host:port"
        ' as the server with the port left at 0, or the bare host with iPort. Both forms are used
        ' below. The receiver defaults to an empty string.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [TextField2], [NumField2]) VALUES ('EMAIL_SETUP', @Code, @Sender, @Server, @Receiver, @Port)",
                                                       New Hashtable From {{"@Code", CStr(lTypeID)}, {"@Sender", sSender}, {"@Server", sServer}, {"@Receiver", sReceiver}, {"@Port", iPort}}))
    End Sub

    ''' <summary>Checks that the stand-in took one message from this sender to these addresses.</summary>
    Private Shared Sub AssertReached(smtp As SmtpStandIn, sSender As String, ParamArray sRecipients() As String)
        ' WaitForMessage must succeed before MailFrom and Recipients are read. Assert.Equal
        ' compares the arrays element by element, so recipients have to be given in the order the
        ' message used them.
        Assert.True(smtp.WaitForMessage())
        Assert.Equal(sSender, smtp.MailFrom)
        Assert.Equal(sRecipients, smtp.Recipients.ToArray)
    End Sub

    ''' <summary>The handler's history without its time stamps.</summary>
    Private Shared Function History(typConnection As clsConnectionVars) As String()
        Return typConnection.chlHandler.GetMessageHistory().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Substring(20)).ToArray
    End Function

    ''' <summary>A signed-in user with no e-mail address of his own, so the set-up's addresses are offered.</summary>
    Private Shared Sub SignInWithoutAddress(typConnection As clsConnectionVars)
        ' The user row has a username and a name but no e-mail address, which leaves the set-up's
        ' addresses as the ones to offer.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA', 'Anna Lee')"))
        ' Identity is read straight after the INSERT so that it gives the new user's ID.
        typConnection.chlHandler.UserID = typConnection.dbcConnector.Identity
        ' The security object is rebuilt for the new UserID so that mail code on this connection
        ' acts as this user.
        typConnection.chlHandler.SecurityObject = New ICS_Security.clsSecurity(typConnection.chlHandler, typConnection.chlHandler.UserID)
    End Sub

    <Fact>
    Public Sub ASupportMailGoesThroughTheSupportSetupFromAndToItsAddresses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        SignInWithoutAddress(typConnection)
        ' TestingMode is shared static state. It is saved here and restored in Finally so that the
        ' False set below cannot leak into other tests.
        Dim bTestingMode As Boolean = clsTestingMode.TestingMode
        Using smtp As New SmtpStandIn()
            ' The server goes in as "host:port" and the port column stays 0, so this test relies
            ' on the port being read from the server text.
            AddSetup(typConnection, eEmailingType.SupportEmail, smtp.Host & ":" & smtp.Port, "support@site.test", "helpdesk@site.test")
            ' Live, not in testing mode (which sends every support mail to its test receiver).
            clsTestingMode.TestingMode = False
            Try
                ' One mail is sent for reference SN0001, with a single line that has an empty key
                ' and the text "Printer offline".
                Assert.True(clsSupportEmail.SendIndividualEmails("SN0001", New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("", "Printer offline")}, typConnection))
            Finally
                ' This restore runs even if the send throws, so later tests see the flag as it
                ' was.
                clsTestingMode.TestingMode = bTestingMode
            End Try

            ' The sender comes from the set-up's Description and the receiver from its TextField2,
            ' because the signed-in user has no address.
            AssertReached(smtp, "support@site.test", "helpdesk@site.test")
        End Using
        ' The user was asked (and agreed) to send from and to the set-up's addresses; nothing else was reported.
        Assert.Equal({"frmSupport_7: support@site.test", "frmSupport_8: helpdesk@site.test"}, History(typConnection))
    End Sub

    <Fact>
    Public Sub AnIssueMailGoesThroughTheSupportSetupFromAndToItsAddresses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        SignInWithoutAddress(typConnection)
        ' Unlike the support mail above, this test leaves TestingMode untouched.
        Using smtp As New SmtpStandIn()
            AddSetup(typConnection, eEmailingType.SupportEmail, smtp.Host & ":" & smtp.Port, "support@site.test", "helpdesk@site.test")

            Assert.True(clsIssuesEmail.SendIndividualEmails("IS0001", New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("", "Task overdue")}, typConnection))

            AssertReached(smtp, "support@site.test", "helpdesk@site.test")
        End Using
        ' Even for a blank user this returns the set-up's sender. The call also reports the
        ' sender, which is why the history below holds a third entry.
        Assert.Equal("support@site.test", clsIssuesEmail.ShouldSendFromDefaultEmailAddress(New ICS_Security.cls_User, typConnection))
        ' The first two entries come from the send and the last from the call just above.
        Assert.Equal({"frmSupport_7: support@site.test", "frmSupport_8: helpdesk@site.test", "frmSupport_7: support@site.test"}, History(typConnection))
    End Sub

    <Fact>
    Public Sub AnSmsFailureNoticeGoesThroughItsSetupToTheErrorAddress()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The error receiver comes from this SYS_PREFERENCES row's TextField1, not from the
        ' set-up, which gets no receiver here.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('SYS_PREFERENCES', 'SMS_ERROR_EMAIL', 'SMS errors to', 'ops@site.test')"))
        Using smtp As New SmtpStandIn()
            AddSetup(typConnection, eEmailingType.SMSFailureEmail, smtp.Host & ":" & smtp.Port, "sms@site.test")

            ' The arguments are the failed SMS text and the reason it failed. The assert on the
            ' message data below checks that the reason appears in the body.
            clsSendSMS_MessageMedia.SendSMSFailedNotificationEmail(typConnection, "0412 345 678: Your order is ready", "Invalid number")

            AssertReached(smtp, "sms@site.test", "ops@site.test")
            Assert.Contains("Invalid number", smtp.Data)
        End Using
        ' An empty history means the notice was sent without reporting anything to the user.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ARejectedPickupIsAlertedThroughTheDepotSetupToTheDepot()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        Dim db = typConnection.dbcConnector
        ' PickupDepotID 2 links the consignment to depot 2, whose default address is saved below
        ' with ReferenceID 2.
        Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders", .PickupDepotID = 2}
        Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
        Dim lConsignmentID As Long = typConsignment.ID
        Assert.True(db.ExecSQL(clsEmail.GetSQL_SaveEmail(New cls_Email With {.ReferenceID = 2, .ReferenceType = ReferenceType.DEPOT, .EmailAddress = "depot2@site.test", .IsDefault = 1}, typConnection)))
        ' The rejection reason is a PDA_REJECT_PICKUP_REASON row, and its ID goes into the POP
        ' record as ReasonID.
        Dim lRefusedID As Long = TestDatabase.AddParam(typConnection, "PDA_REJECT_PICKUP_REASON", "REFUSED", 1)
        Assert.True(clsTMSPOP.InsertTMS_POP(New cls_TMSPOP With {.DriverID = 5, .ReasonID = lRefusedID, .ReasonNote = "not ready", .ConsignmentID = lConsignmentID, .DateTime = #3/2/2026 9:15:00 AM#}, typConnection))
        ' Identity is read straight after InsertTMS_POP, so it is the new POP record's ID. That ID
        ' is what the alert is given.
        Dim lPOPID As Long = db.Identity
        Using smtp As New SmtpStandIn()
            AddSetup(typConnection, eEmailingType.DepotNonDeliveryAlert, smtp.Host & ":" & smtp.Port, "depots@site.test")

            clsTMSPOD.SendDepotRejectPickupAlert(New List(Of Long) From {lPOPID}, typConnection)

            ' The recipient is the depot's default address, since the set-up was added with no
            ' receiver.
            AssertReached(smtp, "depots@site.test", "depot2@site.test")
            ' Consignment_Number is the one InsertConsignment filled in on the object.
            Assert.Contains("DepotRejectPickupAlertSubject: " & typConsignment.Consignment_Number, smtp.Data)
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnEarlyReleaseDateIsMailedThroughTheSupportSetup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Jobs may be released no sooner than 5 operating days ahead; the stored date is today.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [DateField1]) VALUES ('FORECASTING_MFG', 'MIN_JOB_RELEASE_DATE', 'Release dates', 5, 0, 'planner@site.test', @Today)",
                                                       New Hashtable From {{"@Today", Today}}))
        Using smtp As New SmtpStandIn()
            AddSetup(typConnection, eEmailingType.SupportEmail, smtp.Host & ":" & smtp.Port, "factory@site.test")

            ' The stored date is today and the minimum is 5 days. The call still returns the
            ' stored date, and it mails the planner address in TextField1 through the support
            ' set-up, as the asserts below check.
            Assert.Equal(Today, New clsMFGJob(typConnection).GetMinReleasedStartDate(True))

            AssertReached(smtp, "factory@site.test", "planner@site.test")
            ' clsMFGJob_12 is the same message key that appears in the history entry below.
            Assert.Contains("clsMFGJob_12", smtp.Data)
        End Using
        ' The too-early date is reported, as the job does; nothing else is.
        Assert.Equal({"GetMinReleasedStartDate: clsMFGJob_12: " & Format(Today, "dd/MM/yyyy") & ", 5"}, History(typConnection))
    End Sub

    <Fact>
    Public Sub AMailTakesTheDefaultSetupsServerPortAndSender()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Using smtp As New SmtpStandIn()
            ' Here the host goes in alone and the port through iPort, so the port has to be read
            ' from NumField2.
            AddSetup(typConnection, eEmailingType.DefaultEmailingType, smtp.Host, "office@site.test", iPort:=smtp.Port)

            ' No emailing type is named here, and the test expects the default type's set-up to
            ' supply the server, port and sender.
            Dim objMail As New clsMail("", typConnection)

            ' The recipient is the fourth argument. The third, passed as an empty string, adds no
            ' address.
            Assert.True(objMail.SendMail("Hello", "Body", "", "anna@example.test"))
            AssertReached(smtp, "office@site.test", "anna@example.test")
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheDefaultEmailServerIsTheServerOfTheTypesSetup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        AddSetup(typConnection, eEmailingType.SupportEmail, "mail.site.test", "support@site.test")
        ' A set-up of the site's own that no type keys, with a text Code.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('EMAIL_SETUP', 'SPARE', 'spare@site.test', 'spare.site.test')"))

        ' The SPARE row has a text Code that matches no type ID, so it must be passed over. Only
        ' the SupportEmail row's TextField1 is expected.
        Assert.Equal("mail.site.test", clsEmail.GetDefaultEmailServer(typConnection, eEmailingType.SupportEmail))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AChildCompanyMailGoesThroughTheMultiCompanySetup()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Using smtp As New SmtpStandIn()
            ' This set-up has no receiver, so the child mail can only reach the address on the
            ' cls_CompanyChild.
            AddSetup(typConnection, eEmailingType.MultiCompany, smtp.Host & ":" & smtp.Port, "group@site.test")

            Assert.True(clsCompanyChild.SendChildMail(New cls_CompanyChild With {.EmailAddress = "child@branch.test"}, "Set-up", "Your company is linked.", typConnection))

            AssertReached(smtp, "group@site.test", "child@branch.test")
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AParentCompanyMailGoesThroughTheMultiCompanySetupToItsReceiver()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Using smtp As New SmtpStandIn()
            ' Here a receiver is given. The cls_CompanyParent below has nothing set, so the mail
            ' is expected to go to TextField2.
            AddSetup(typConnection, eEmailingType.MultiCompany, smtp.Host & ":" & smtp.Port, "group@site.test", "head@office.test")

            Assert.True(clsCompanyParent.SendParentMail(New cls_CompanyParent, "Accounts mapped", "The child's accounts are mapped.", typConnection))

            AssertReached(smtp, "group@site.test", "head@office.test")
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
