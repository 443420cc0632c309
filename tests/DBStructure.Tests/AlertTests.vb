''' <summary>
''' Services: alerts keyed by their EXPORT_MAILING_TYPE number (NumField1): the consignment-created SMS and the
''' e-mail template check a confirmation request starts with.
''' </summary>
Public Class AlertTests

    Private Shared Function Add(typConnection As clsConnectionVars, sSQL As String, ParamArray oValues() As Object) As Long
        Dim colParameters As New Hashtable
        For i As Integer = 0 To oValues.Length - 1
            colParameters.Add("@p" & i, oValues(i))
        Next
        Assert.True(typConnection.dbcConnector.ExecSQL(sSQL, colParameters), typConnection.dbcConnector.GetErrorException()?.Message)
        Return typConnection.dbcConnector.Identity()
    End Function

    <Fact>
    Public Sub AConsignmentBookedOnTheVehicleQueuesItsReceiverTheConsignmentCreatedSms()
        Dim typConnection As clsConnectionVars = TransportTests.ConnectWithoutGeocoding()
        ' SMS installed, read in as the calling program does when it starts; the process-wide list is cleared after.
        CodeListsFinanceOrdersServicesTests.InstallModule(typConnection, ICS_Enums.enumICSModules.SMS)
        Try
            Assert.True(clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.SMS, typConnection, True))
            ' The consignment-created alert: its recipients' statement (the type's Value) and its template.
            Dim lStatementID As Long = Add(typConnection, "INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [ManualList], [LastUpdated], [UserID], [IncludeSummary], [IsModified], [PreventInstantSearch], [Notes], [Title]) VALUES ('smsCreatedReceiver', @p0, '', 0, GETDATE(), 0, 0, 0, 0, '', 'Consignment created receiver')",
                                           "SELECT [ReceiverTelephoneNo] AS [TelephoneNo] FROM [TMS_Consignment] WHERE [ID] = %DocumentID%")
            Add(typConnection, "UPDATE [Param] SET [Value] = @p1 WHERE [Param] = 'EXPORT_MAILING_TYPE' AND [NumField1] = @p0", EnumEmailAndExportType.Consignment_Created_Alert, lStatementID.ToString)
            Dim lTypeID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.Consignment_Created_Alert, ManageParameters.ReturnTypes.NumField1)
            Add(typConnection, "INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('MOBILE_FORMATS', 'AU', '04', '614')")
            Assert.True(clsSMSTemplate.InsertSMSTemplate(New cls_SMSTemplate With {.TemplateName = "Created", .TemplateForID = lTypeID, .Message = "Your consignment is booked"}, typConnection))
            ' A consignment booked on the vehicle (Confirmed) with a delivery leg that is not automatic.
            Dim lOnVehicleID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Confirmed, ManageParameters.ReturnTypes.NumField1)
            Dim typConsignment As New cls_TMS_Consignment With {.Consignment_Date = #2026-03-02#, .SenderName = "Acme Pty Ltd", .ReceiverName = "Bolt Traders", .ReceiverTelephoneNo = "0400 000 001", .PhysicalStatusID = lOnVehicleID, .AutoPickup = 1, .AutoDelivery = 0}
            typConsignment.SenderAddress = New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
            typConsignment.ReceiverAddress = New cls_Address With {.Address = "9 High Street", .Suburb = "Shelbyville", .Postcode = "3000"}
            typConsignment.ConsignmentLines = {New cls_TMS_ConsignmentLine With {.Description = "Cartons", .Items = 4, .Weight = 120.5D}}

            Assert.True(clsConsignment.InsertConsignment(typConsignment, typConnection))
            Dim lConsignmentID As Long = typConsignment.ID

            Dim typLog As cls_SMSLog = clsSMSLog.GetSMSLog(" WHERE [DocumentTypeID] = " & lTypeID, typConnection)
            Assert.Equal(lConsignmentID, typLog.DocumentID)
            ' The receiver's alert (second reference 1, not read back by the log's own select).
            Assert.Equal(1L, CLng(typConnection.dbcConnector.GetDataTable("SELECT [DocumentID_2] FROM [SMSLog] WHERE [ID] = @ID", New Hashtable From {{"@ID", typLog.ID}}).Rows(0)(0)))
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            GetType(clsModulesInstalled).GetField("_hstModulesInstalled", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        End Try
    End Sub

End Class
